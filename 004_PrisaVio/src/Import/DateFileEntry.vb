' Pairs a file's date with an approved-week import flag and formats the date for display.
Namespace Import
Public Class DateFileEntry
    Public Property FileDate As Date
    Public Property ImportedIntoApprovedWeek As Boolean

    Public Sub New(fileDate As Date, importedIntoApprovedWeek As Boolean)
        Me.FileDate = fileDate
        Me.ImportedIntoApprovedWeek = importedIntoApprovedWeek
    End Sub

    Public ReadOnly Property DisplayText As String
        Get
            ' Month and day are zero-padded to two digits.
            Return FileDate.ToString("yyyy-MM-dd")
        End Get
    End Property
End Class
End Namespace
