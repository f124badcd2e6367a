' Maps a ValvobexLogEventViewModel.ApprobationValues value to a localized label for WPF bindings,
' and the conversion runs one way only.
Imports System.Globalization
Imports System.Windows.Data
Imports PrisaVio.Data

Namespace Converters
    Public Class ApprobationValuesConverter
        Inherits SingletonMarkup(Of ApprobationValuesConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Anything that is not an ApprobationValues, including Nothing, shows as an empty
            ' label instead of throwing.
            If Not TypeOf (value) Is ValvobexLogEventViewModel.ApprobationValues Then Return ""

            Select Case CType(value, ValvobexLogEventViewModel.ApprobationValues)
                Case ValvobexLogEventViewModel.ApprobationValues.Paid
                    Return My.Resources.Paid
                Case ValvobexLogEventViewModel.ApprobationValues.Unpaid
                    Return My.Resources.Unpaid
                Case ValvobexLogEventViewModel.ApprobationValues.Excluded
                    Return My.Resources.Excluded
                Case ValvobexLogEventViewModel.ApprobationValues.Undefined
                    ' Undefined gets the same empty label as input that is not an
                    ' ApprobationValues.
                    Return ""
                Case Else
                    ' Any enum member or number not handled above throws, so a new member needs
                    ' its own case here.
                    Throw New NotImplementedException()
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' A label cannot be turned back into an enum value, so two-way binding is refused.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
