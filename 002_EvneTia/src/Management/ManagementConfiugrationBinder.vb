Namespace Management
    ''' <summary>
    ''' A control bound to a management configuration.
    ''' </summary>
    Public Interface ManagementConfiugrationBinder
        Property Configuration As ManagementConfig
    End Interface
End Namespace
