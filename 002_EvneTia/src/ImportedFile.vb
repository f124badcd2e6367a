''' <summary>
''' Immutable pair of a file's name and its size, both set once at construction.
''' </summary>
Public Class ImportedFile

    Public ReadOnly Property FileName As String

    Public ReadOnly Property FileSize As Long

    Public Sub New(fileName As String, fileSize As Long)
        Me.FileName = fileName
        Me.FileSize = fileSize
    End Sub

End Class
