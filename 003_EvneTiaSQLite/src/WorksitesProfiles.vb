''' <summary>
''' A profile list bound to the table named WorksitesProfiles.
''' </summary>
Public Class WorksitesProfiles
    Inherits ListProfiles
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "WorksitesProfiles"
        End Get
    End Property
End Class
