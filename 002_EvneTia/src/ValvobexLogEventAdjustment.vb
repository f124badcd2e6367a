''' <summary>
''' Holds one adjustment event for a machine. MachineID and Date are fixed at construction; every
''' other property can be set afterwards.
''' </summary>
Public Class ValvobexLogEventAdjustment

#Region "Props"
    ''' <summary>
    ''' ID of the adjustment
    ''' </summary>
    ''' <returns></returns>
    '''
    Public Property ID As Integer

    ''' <summary>
    ''' ID of the machine
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MachineID As String

    ''' <summary>
    ''' Name of the machine
    ''' </summary>
    ''' <returns></returns>
    Public Property MachineName As String

    ''' <summary>
    ''' Date of the adjustment
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property [Date] As Date

    ''' <summary>
    ''' Duration of the adjustement
    ''' </summary>
    ''' <returns></returns>
    Public Property EventIntervalAsDecimalHours As Double

    ''' <summary>
    ''' String description of the adjustment
    ''' </summary>
    ''' <returns></returns>
    Public Property EventType As String

    ''' <summary>
    ''' Worksite where the adjustment has occured
    ''' </summary>
    ''' <returns></returns>
    Public Property Worksite As String

    ''' <summary>
    ''' Operator responsible for the adjustment
    ''' </summary>
    ''' <returns></returns>
    Public Property [Operator] As String


    Public Property [Client] As String

    Public Property Comment As String

    ''' <summary>
    ''' Optional parameter given to store aditional metadata about a shake.
    ''' </summary>
    ''' <returns></returns>
    Public Property Metadata As Dictionary(Of String, Object)

#End Region

#Region "Meth"

    Public Sub New(
        ByVal id As Integer,
                   ByVal machineID As String, machineName As String, ByVal [date] As Date, ByVal eventIntervalAsDecimalHours As Double, ByVal eventType As String, ByVal worksite As String, ByVal [operator] As String, ByVal client As String,
                   ByVal comment As String, ByVal metadata As Dictionary(Of String, Object))


        Me.ID = id
        ' The backing fields are assigned directly because MachineID and Date are ReadOnly.
        Me._MachineID = machineID
        Me.MachineName = machineName 'Must be non null
        Me._Date = [date] 'Should be non null
        Me.EventIntervalAsDecimalHours = eventIntervalAsDecimalHours 'Should be non null
        Me.EventType = eventType 'Should be non null
        Me.Worksite = worksite
        Me.Operator = [operator]
        Me.Client = client
        Me.Comment = comment
        ' The dictionary is stored as passed, so later changes made by the caller show up here.
        Me.Metadata = metadata


    End Sub

    Public Overrides Function ToString() As String
        ' The interval prints as a TimeSpan, e.g. 1.5 hours becomes 01:30:00.
        Return $"{Me.MachineName}: {Me.Date.ToString("yyyy-MM-dd")} : {TimeSpan.FromHours(Me.EventIntervalAsDecimalHours).ToString()} : Adjustment"
    End Function

#End Region

End Class
