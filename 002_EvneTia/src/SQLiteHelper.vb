''' <summary>
''' Adds two more leading backslashes to UNC paths used as SQLite data sources; other paths are
''' returned unchanged.
''' </summary>
Public Class SQLiteHelper

    Public Shared Function GetNetworkPathCompatibleDataSource(path As String) As String
        If path.StartsWith("\\") Then
            Return "\\" & path
        End If
        Return path
    End Function

End Class
