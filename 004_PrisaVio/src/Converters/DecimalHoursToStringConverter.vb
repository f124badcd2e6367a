' Formats a duration held as decimal hours, either as a two-decimal number or as hours and
' minutes, depending on the DurationHourDisplay user setting.
Imports System.Globalization
Imports System.Windows.Data
Imports EvneTia

Namespace Converters
    Public Class DecimalHoursToStringConverter
        Inherits SingletonMarkup(Of DecimalHoursToStringConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Only a boxed Double is accepted, so a Single, a Decimal or Nothing gives Nothing.
            If TypeOf value IsNot Double Then Return Nothing
            Dim decimalHours As Double = CType(value, Double)
            If My.Settings.DurationHourDisplay = HourDisplay.DecimalHours Then
                ' For example, 1.5 gives "1.50", with the current culture's decimal separator.
                Return decimalHours.ToString("0.00")
            ElseIf My.Settings.DurationHourDisplay = HourDisplay.HoursMinutes Then
                Dim span = TimeSpan.FromHours(decimalHours)
                ' Hours come from TotalHours rather than Hours, so durations of a day or more keep
                ' counting; for example, 26.25 gives "26:15", and using absolute values keeps the
                ' minus sign out of both parts.
                Dim hhmm As String = CInt(Math.Floor(Math.Abs(span.TotalHours))).ToString("00") + ":" + Math.Abs(span.Minutes).ToString("00")
                ' The sign is added once, at the front; for example, -1.5 gives "-01:30", and
                ' -0.25 gives "-00:15".
                If value < 0 Then hhmm = "-" + hhmm
                Return hhmm
            Else
                ' A setting value that is neither of the two display modes throws.
                Throw New NotSupportedException()
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
