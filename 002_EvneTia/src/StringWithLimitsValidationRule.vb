Imports System.Globalization

''' <summary>
''' Accepts text of at most MaxLength characters; Nothing counts as empty.
''' </summary>
Public Class StringWithLimitsValidationRule
    Inherits ValidationRule

    Public Property MaxLength As Integer = Integer.MaxValue

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        If Convert.ToString(value, cultureInfo).Length > MaxLength Then
            Return New ValidationResult(False, String.Format(My.Resources.TextMustNotExceed, MaxLength))
        End If
        Return ValidationResult.ValidResult
    End Function
End Class
