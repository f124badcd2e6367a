' Combines several bound values with a logical AND for a MultiBinding, and counts any source
' binding that has not yet produced a value as False.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
    Public Class BooleansAndConverter
        Inherits SingletonMarkup(Of BooleansAndConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' Starts as True, so an empty values array gives True.
            Dim result As Boolean = True
            For Each value As Object In values
                Dim boolValue As Boolean = False
                ' UnsetValue arrives while a source binding has no value, and it counts as False,
                ' so the result stays False until every source resolves.
                If Not value Is DependencyProperty.UnsetValue Then
                    boolValue = CType(value, Boolean)
                End If
                ' The loop never stops early, so every value is cast, and a value that is neither
                ' a Boolean nor unset throws even when the result is already False.
                result = result And boolValue
            Next

            Return result
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
