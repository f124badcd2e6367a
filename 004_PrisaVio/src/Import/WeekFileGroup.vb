' Holds one week's label, its date entries and an approved-week import flag; MachineFileGroup
' counts these entries for its total.
Namespace Import
Public Class WeekFileGroup
    Public Property WeekLabel As String
    Public Property DateEntries As List(Of DateFileEntry)
    Public Property ImportedIntoApprovedWeek As Boolean

    Public Sub New(weekLabel As String, dateEntries As List(Of DateFileEntry), importedIntoApprovedWeek As Boolean)
        Me.WeekLabel = weekLabel
        Me.DateEntries = dateEntries
        Me.ImportedIntoApprovedWeek = importedIntoApprovedWeek
    End Sub
End Class
End Namespace
