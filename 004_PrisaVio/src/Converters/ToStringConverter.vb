Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Shows any value through its ToString; Nothing stays Nothing.
    ''' </summary>
    Public Class ToStringConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' The null-conditional call passes Nothing through. Other values use their own
            ' ToString, which ignores the culture argument, so a Double such as 1.5 follows the
            ' thread's current culture.
            Return value?.ToString()
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' One-way only; writing back throws.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
