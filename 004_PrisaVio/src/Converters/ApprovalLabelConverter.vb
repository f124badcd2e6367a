' Shows a Boolean as the localized paid or unpaid label in one-way WPF bindings.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Public Class ApprovalLabelConverter
        Inherits SingletonMarkup(Of ApprovalLabelConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing gives an empty label, so an unset value is not shown as unpaid.
            If value Is Nothing Then Return ""
            ' CType converts at run time, so the string "True" also counts as paid, and a value
            ' that cannot become a Boolean throws.
            If CType(value, Boolean) Then
                Return My.Resources.Paid
            Else
                Return My.Resources.Unpaid
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
