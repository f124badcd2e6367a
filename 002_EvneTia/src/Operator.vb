''' <summary>
''' Named operator with an optional contractor and supervisor, each left Nothing when not given; all
''' three are fixed after construction.
''' </summary>
Public Class [Operator]

    Public ReadOnly Property Name As String
    Public ReadOnly Property Contractor As Contractor
    Public ReadOnly Property Supervisor As Supervisor

    Public Sub New(name As String, Optional contractor As Contractor = Nothing, Optional supervisor As Supervisor = Nothing)
        Me.Name = name
        Me.Contractor = contractor
        Me.Supervisor = supervisor
    End Sub

End Class
