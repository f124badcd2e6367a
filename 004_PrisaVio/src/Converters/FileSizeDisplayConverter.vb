' Formats a byte count as a whole number with a unit that scales by powers of 1024, and keeps the
' sign of negative counts.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class FileSizeDisplayConverter
        Inherits SingletonMarkup(Of FileSizeDisplayConverter)
        Implements IValueConverter


        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If Not TypeOf (value) Is Long Then Return ""
            Dim bytes As Long = CType(value, Long)
            Dim sizeSuffixes As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
            ' Zero is handled first because the logarithm of 0 is negative infinity, and this
            ' result has no space before the unit, unlike every other size.
            If (bytes = 0) Then
                Return "0" + sizeSuffixes(0)
            End If

            ' Math.Abs throws an OverflowException for Long.MinValue.
            Dim absoluteBytes As Long = Math.Abs(bytes)
            ' place is the whole power of 1024 that fits in the size; for example, 1536 bytes
            ' gives a base-1024 logarithm of about 1.06, so place is 1 and the unit is KB.
            Dim place As Integer = System.Convert.ToInt32(Math.Floor(Math.Log(absoluteBytes, 1024)))
            ' The scaled value is rounded to a whole number with halves going to the even number,
            ' so 1536 bytes (1.5 KB) shows as "2 KB".
            Dim num As Double = Math.Round(absoluteBytes / Math.Pow(1024, place), 0)
            ' Math.Sign puts the sign back, so -2048 gives "-2 KB".
            Return String.Format("{0} {1}", Math.Sign(bytes) * num, sizeSuffixes(place))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
