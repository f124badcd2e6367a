''' <summary>
''' Mutable record of one imported file, the machine it came from, and whether it went into an
''' approved week, which ImportHistoryEntry reads.
''' </summary>
Public Class ImportedFileInfo

    Public Property FileName As String
    Public Property MachineName As String
    Public Property ImportedIntoApprovedWeek As Boolean

    Public Sub New()

    End Sub

    Public Sub New(fileName As String, machineName As String, importedIntoApprovedWeek As Boolean)
        Me.FileName = fileName
        Me.MachineName = machineName
        Me.ImportedIntoApprovedWeek = importedIntoApprovedWeek
    End Sub

End Class
