' Collects a machine's week groups under one flag and counts its files by summing each week's date
' entries.
Namespace Import
Public Class MachineFileGroup
    Public Property MachineName As String
    Public Property WeekGroups As List(Of WeekFileGroup)
    Public Property ImportedIntoApprovedWeek As Boolean
    Public Sub New(machineName As String, weekGroups As List(Of WeekFileGroup), importedIntoApprovedWeek As Boolean)
        Me.MachineName = machineName
        Me.WeekGroups = weekGroups
        Me.ImportedIntoApprovedWeek = importedIntoApprovedWeek
    End Sub
    Public ReadOnly Property TotalFileCount As Integer
        Get
            ' An empty WeekGroups gives 0, while a Nothing list, or a week whose DateEntries is
            ' Nothing, throws.
            Return WeekGroups.Sum(Function(w) w.DateEntries.Count)
        End Get
    End Property
End Class
End Namespace
