' Formats a distance as a rounded label in metres, and switches to kilometres above 1000.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class DistanceLabelConverter
        Inherits SingletonMarkup(Of DistanceLabelConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any input that is not a boxed Double, including Nothing, gives an empty label.
            If TypeOf (value) IsNot Double Then Return ""

            Dim distance As Double = CType(value, Double)

            ' The test is strictly greater than, so exactly 1000 shows as "1000 m", while 1500
            ' gives "1.5 km" with the current culture's decimal separator.
            If distance > 1000 Then
                distance /= 1000
                ' With AwayFromZero, 1250 gives "1.3 km" rather than "1.2 km".
                Return Math.Round(distance, 1, MidpointRounding.AwayFromZero).ToString() + " km"
            Else
                ' Math.Round without a mode rounds halves to the even number, so 2.5 gives "2 m"
                ' and 3.5 gives "4 m"; negative distances always land in this branch.
                Return Math.Round(distance).ToString() + " m"
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
