''' <summary>
''' An instance of <see cref="DbMachine"/> which has not to be imported after being exported in a database backup (.mdb file)
''' </summary>
Public Class HiddenMachine
    ''' <summary>
    ''' The hidden machine name
    ''' </summary>
    Public ReadOnly Property MachineName As String

    ''' <summary>
    ''' The hidden machine ID
    ''' </summary>
    Public ReadOnly Property MachineID As String

    ''' <summary>
    ''' Creates a new HiddenMachine instance
    ''' </summary>
    ''' <param name="machineName">The machine name</param>
    ''' <param name="machineID">The machine ID</param>
    Public Sub New(ByVal machineName As String, ByVal machineID As String)
        Me.MachineName = machineName
        Me.MachineID = machineID
    End Sub

    ''' <summary>
    ''' Checks if the current instance of <see cref="HiddenMachine"/> equals another object
    ''' </summary>
    ''' <param name="obj">The object to check for equality</param>
    ''' <returns><c>True</c> when the two objects are the same, <c>False</c> otherwise</returns>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf (obj) IsNot HiddenMachine Then
            Return False
        Else
            Dim machine As HiddenMachine = obj
            ' Both name and ID must match; the same name with another ID is a different hidden
            ' machine.
            Return Me.MachineName = machine.MachineName AndAlso Me.MachineID = machine.MachineID
        End If
    End Function

    ''' <summary>
    ''' Gets the current class hashcode
    ''' </summary>
    ''' <returns>The MachineName and MachineID properties hash code</returns>
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same two read-only properties that Equals compares, so equal instances hash
        ' alike and the hash never changes. HashCode is seeded per process, so its result must not
        ' be persisted.
        Dim hash As New HashCode
        hash.Add(MachineName)
        hash.Add(MachineID)
        Return hash.ToHashCode
    End Function
End Class
