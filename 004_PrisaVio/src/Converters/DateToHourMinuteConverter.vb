Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Shows the time of a date as hours and minutes, for example 14:05.
    ''' </summary>
    Public Class DateToHourMinuteConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any other value, including Nothing or DBNull, gives Nothing, so the target shows
            ' blank instead of failing.
            If TypeOf value IsNot Date Then Return Nothing
            ' HH is the 24-hour clock, and seconds are cut rather than rounded: 14:05:59 gives
            ' 14:05. The ':' separator follows the current culture, not the culture argument.
            Return CType(value, Date).ToString("HH:mm")
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Display only; a two-way binding would throw here.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
