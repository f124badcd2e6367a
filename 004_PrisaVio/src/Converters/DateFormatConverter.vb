' Formats a DateTime for display as the current culture's short date followed by the full weekday
' name.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class DateFormatConverter
        Inherits SingletonMarkup(Of DateFormatConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any non-date input, including Nothing, gives Nothing, so the target shows nothing.
            If Not TypeOf (value) Is DateTime Then Return Nothing

            ' .Date drops the time of day before formatting.
            Dim dt = CType(value, DateTime).Date
            ' The pattern comes from CurrentCulture, not from the binding's culture argument; for
            ' example, the pattern M/d/yyyy becomes "M/d/yyyy, dddd", which puts the weekday after
            ' a comma.
            Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + ", dddd")
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
