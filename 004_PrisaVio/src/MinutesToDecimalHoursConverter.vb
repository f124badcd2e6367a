' Converts a bound Double to a whole number by multiplying by 60, and divides by 60 when
' converting back.
Imports System.Globalization
Imports System.Windows.Data


Public Class MinutesToDecimalHoursConverter
    Inherits SingletonMarkup(Of MinutesToDecimalHoursConverter)
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is Double Then Return Nothing
        ' For example, 1.5 becomes 90; any value that is not a Double binds as Nothing.
        Return Math.Round(value * 60.0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value / 60.0
    End Function
End Class
