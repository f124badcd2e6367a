' Converts between a Double count of hours and a DateTime for WPF bindings, anchoring the hours to
' the default DateTime, midnight on 1 January of year 1.
Imports System.Globalization
Imports System.Windows.Data
Imports EvneTia

Namespace Data.Day
Public Class DateTimeToDecimalHoursConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If Not TypeOf (value) Is Double Then Return Nothing

		' Negative hours clamp to zero, so -1 maps to that midnight, while 2.5 gives 02:30 on the
		' same day.
		value = Math.Max(value, 0)
		Dim d As DateTime = Nothing
		Return d.AddHours(value)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		If Not TypeOf (value) Is DateTime Then Return Nothing

		Return CDate(value).ToDecimalHours
	End Function
End Class
End Namespace
