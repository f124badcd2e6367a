Namespace LanviNia
    Friend Class General
        ''' <summary>
        ''' The licence code's lookup of the strings it hides. No decoder here: the argument comes back
        ''' unchanged, so nothing hidden is ever revealed.
        ''' </summary>
        Public Shared Function Base64Decode(value As String) As String
            Return value
        End Function
    End Class
End Namespace
