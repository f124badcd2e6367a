Namespace WPF
    ''' <summary>
    ''' Column headers taken with x:Static by the cloud profile grids.
    ''' </summary>
    Public Class DgText
        Public Shared ReadOnly Property Export As String = "Exporter"
        Public Shared ReadOnly Property Namee As String = My.Resources.Name
    End Class
End Namespace
