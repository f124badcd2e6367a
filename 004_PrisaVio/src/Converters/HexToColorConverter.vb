' Converts between a color string such as "#FF8000" and a WPF Color, and writing back drops the
' alpha channel.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
    Public Class HexToColorConverter
        Inherits SingletonMarkup(Of HexToColorConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any non-string input, including Nothing, gives Transparent.
            If Not TypeOf (value) Is String Then Return Colors.Transparent

            ' ConvertFromString also accepts named colors and the #AARRGGBB form, and it throws a
            ' FormatException on text it cannot parse.
            Return ColorConverter.ConvertFromString(value.ToString())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' A value that is not a Color writes back the fully transparent black string.
            If Not TypeOf (value) Is Color Then Return "#00000000"
            Dim colorValue = CType(value, Color)
            ' Only R, G and B are written, so a half-transparent red goes back as "#FF0000" and
            ' comes out opaque on the next Convert.
            Return String.Format("#{0:X2}{1:X2}{2:X2}", colorValue.R, colorValue.G, colorValue.B)
        End Function
    End Class
End Namespace
