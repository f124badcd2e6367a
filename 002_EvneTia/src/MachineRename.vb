''' <summary>
''' Pairs a machine's fixed previous name with an editable replacement name.
''' </summary>
Public Class MachineRename

    Public ReadOnly Property OldName As String
    Public Property NewName As String

    Public Sub New(oldName As String, newName As String)
        Me.OldName = oldName
        Me.NewName = newName
    End Sub

End Class
