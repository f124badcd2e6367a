''' <summary>
''' Binds the shared list-profile column layout to the EventsProfiles table.
''' </summary>
Public Class EventsProfiles : Inherits ListProfiles
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "EventsProfiles"
        End Get
    End Property
End Class
