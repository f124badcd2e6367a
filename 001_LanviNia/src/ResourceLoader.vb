Namespace LanviNia
    Friend Class ResourceLoader
        ''' <summary>
        ''' The licence windows' lookup of the strings they hide by number. No decoder here: the number
        ''' comes back as text, so nothing hidden is ever revealed.
        ''' </summary>
        Public Shared Function bq(id As Integer) As String
            Return id.ToString()
        End Function
    End Class
End Namespace
