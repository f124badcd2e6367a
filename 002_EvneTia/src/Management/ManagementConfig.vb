Namespace Management
    ''' <summary>
    ''' The management configuration a ManagementConfiugrationBinder edits.
    ''' </summary>
    Public Class ManagementConfig
    End Class
End Namespace
