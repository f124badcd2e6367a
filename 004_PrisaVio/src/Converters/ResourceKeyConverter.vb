Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Gives the text of a resource: the first value is the resource key, the second the text shown
    ''' when there is no key or no resource under it.
    ''' </summary>
    Public Class ResourceKeyConverter
        Implements IMultiValueConverter

        Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim key = TryCast(values(0), String)
            Return If(If(key Is Nothing, Nothing, My.Resources.ResourceManager.GetString(key, culture)), values(1))
        End Function

        Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
