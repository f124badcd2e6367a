' Shows only the file-name part of a bound path string.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data

Namespace Converters
    Public Class FileNameConverter
        Inherits SingletonMarkup(Of FileNameConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing and any non-string input give Nothing.
            If TypeOf value IsNot String Then Return Nothing
            ' Path.GetFileName keeps the extension, so C:\data\a.shp gives a.shp, and a path
            ' ending in a separator gives an empty string.
            Return Path.GetFileName(CStr(value))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
