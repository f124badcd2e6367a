' Tells whether a bound value's runtime type is exactly the Type passed as the converter
' parameter.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class IsTypeOfConverter
        Inherits SingletonMarkup(Of IsTypeOfConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing counts as not matching any type.
            If value Is Nothing Then Return False
            ' This is an exact type match, so an instance of a derived class gives False, and the
            ' parameter must be a Type object, such as x:Type in XAML, not a type name string.
            Return value.[GetType]().Equals(parameter)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
