' Turns a DateTime into its weekday name with a capital first letter, for display.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class DateToDayLabelConverter
        Inherits SingletonMarkup(Of DateToDayLabelConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any non-date input, including Nothing, gives Nothing.
            If Not TypeOf (value) Is DateTime Then Return Nothing

            ' "dddd" formats the weekday with the thread's current culture, not the culture
            ' argument, so the name follows the UI language.
            Dim dayName As String = CDate(value).ToString("dddd")
            ' ToTitleCase capitalizes the name because some cultures write weekdays in lower case;
            ' for example, French "lundi" becomes "Lundi".
            Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(dayName)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
