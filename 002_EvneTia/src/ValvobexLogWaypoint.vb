''' <summary>
''' One waypoint read from a log: the machine it belongs to, a timestamp, X and Y coordinates, a
''' label and a color string. The parser supplies the timestamp already converted to its requested
''' time zone. Only MachineName can change after construction.
''' </summary>
Public Class ValvobexLogWaypoint

    Public ReadOnly Property MachineID As String
    Public Property MachineName As String
    Public ReadOnly Property TimeStamp As Date
    Public ReadOnly Property XCoord As Double
    Public ReadOnly Property YCoord As Double
    Public ReadOnly Property Label As String
    Public ReadOnly Property Color As String

    Public Sub New(machineID As String, machineName As String, timeStamp As Date, xCoord As Double, yCoord As Double, label As String, color As String)
        Me.MachineID = machineID
        Me.MachineName = machineName
        Me._TimeStamp = timeStamp
        Me._XCoord = xCoord
        Me._YCoord = yCoord
        Me._Label = label
        Me._Color = color
    End Sub

End Class
