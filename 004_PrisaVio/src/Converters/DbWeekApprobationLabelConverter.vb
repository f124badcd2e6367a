' Maps an EvneTia.DbWeekApprobation state to its localized label, and falls back to a generic
' approval label when the bound value is not that enum.
Imports System.Globalization
Imports System.Windows.Data
Imports EvneTia

Namespace Converters
    Public Class DbWeekApprobationLabelConverter
        Inherits SingletonMarkup(Of DbWeekApprobationLabelConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing, or a value of any other type, shows the generic Approval label rather than
            ' an empty string.
            If Not TypeOf (value) Is EvneTia.DbWeekApprobation Then Return My.Resources.Approval

            ' The boxed enum is converted to Integer and then implicitly back to
            ' DbWeekApprobation, and this relies on conversions resolved at run time.
            Dim approbation As EvneTia.DbWeekApprobation = CType(value, Integer)
            ' The branches test the four states in this order: NotApproved, ApprovalPending,
            ' Approved, Final.
            If approbation = EvneTia.DbWeekApprobation.NotApproved Then
                Return My.Resources.NotApproved
            ElseIf approbation = EvneTia.DbWeekApprobation.ApprovalPending Then
                Return My.Resources.ApprobationPending
            ElseIf approbation = EvneTia.DbWeekApprobation.Approved Then
                Return My.Resources.Approved
            ElseIf approbation = EvneTia.DbWeekApprobation.Final Then
                Return My.Resources.FinalApproval
            Else
                ' Any other numeric value throws, and the message holds the value's name or
                ' number, so a new enum member needs its own branch here.
                Throw New NotSupportedException(approbation.ToString())
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
