''' <summary>
''' Named worksite within a sector, optionally tied to a supervisor; all three values are fixed once
''' constructed.
''' </summary>
Public Class Worksite

    Public ReadOnly Property Name As String
    Public ReadOnly Property Sector As String
    Public ReadOnly Property Supervisor As Supervisor

    Public Sub New(name As String, sector As String, Optional supervisor As Supervisor = Nothing)
        Me.Name = name
        Me.Sector = sector
        Me.Supervisor = supervisor
    End Sub

End Class
