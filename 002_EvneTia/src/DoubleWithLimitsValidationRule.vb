Imports System.Globalization

''' <summary>
''' Accepts text that parses as a number between Minimum and Maximum, both included.
''' </summary>
Public Class DoubleWithLimitsValidationRule
    Inherits ValidationRule

    Public Property Minimum As Double = Double.MinValue
    Public Property Maximum As Double = Double.MaxValue

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim number As Double
        ' Nothing and text that is not a number fail like a number out of range.
        If Not Double.TryParse(Convert.ToString(value, cultureInfo), NumberStyles.Float, cultureInfo, number) OrElse number < Minimum OrElse number > Maximum Then
            Return New ValidationResult(False, String.Format(My.Resources.ValueMustBeANumberBetween, Minimum, Maximum))
        End If
        Return ValidationResult.ValidResult
    End Function
End Class
