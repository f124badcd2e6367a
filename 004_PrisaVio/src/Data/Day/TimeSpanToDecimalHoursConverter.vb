' Converts a Double count of hours to a TimeSpan and back for WPF bindings, reading the hours back
' through TotalHours.
Imports System.Globalization
Imports System.Windows.Data

Namespace Data.Day
Public Class TimeSpanToDecimalHoursConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If Not TypeOf (value) Is Double Then Return Nothing

		' Unlike the DateTime converter, negative hours are not clamped here, so -1.5 becomes a
		' negative TimeSpan of 1:30.
		Return TimeSpan.FromHours(value)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		If Not TypeOf (value) Is TimeSpan Then Return Nothing

		Return DirectCast(value, TimeSpan).TotalHours
	End Function
End Class
End Namespace
