Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Turns a line marker's X position, an OLE Automation date on the time axis, into a date.
    ''' NaN, a marker off the plot, gives Nothing.
    ''' </summary>
    Public Class LineMarkerXConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value IsNot Double OrElse Double.IsNaN(CType(value, Double)) Then Return Nothing
            Return Date.FromOADate(CType(value, Double))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
