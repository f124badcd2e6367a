Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Device.Location

''' <summary>
''' One recorded point. TimeStamp is local and can change; TimeStampUTC is fixed and is the
''' reference for time zone changes.
''' </summary>
Public Class ValvobexLogLine

#Region "Props"


    ''' <summary>
    ''' System ID of the machine
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MachineID() As String

    ''' <summary>
    ''' Time of the coordinates (Local TimeZone, not UTC)
    ''' </summary>
    ''' <returns></returns>
    Public Property TimeStamp As DateTime

    ''' <summary>
    ''' Time of the coordinates (UTC)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property TimeStampUTC As DateTime

    ''' <summary>
    ''' X coordinate
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property XCoord As Double?

    ''' <summary>
    ''' Y coordinate
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property YCoord As Double?

    ''' <summary>
    ''' Name of the machine
    ''' </summary>
    ''' <returns></returns>
    Public Property MachineName As String

    ''' <summary>
    ''' Local time, in decimal hours.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property TimeStampAsDecimalHour As Double


    ''' <summary>
    ''' String of coded shakes.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ShakeString As String

    ''' <summary>
    ''' Average shake value for the gps point.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ShakePercent As Integer

    ''' <summary>
    ''' Type of machine for the gps point.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MachineType As String


    Public Property WorkType As String

    Public Property FinalWorkType As String

    Public Property WorkDescription As String

    ''' <summary>
    ''' Work site.
    ''' </summary>
    ''' <returns></returns>
    Public Property WorkSite As String

    ''' <summary>
    ''' Operator of the machine.
    ''' </summary>
    ''' <returns></returns>
    Public Property [Operator] As String


    Public Property BatteryLevel As Integer

    Public Property IsPluggedIn As Boolean

    Public Property Pdop As Double

#End Region

#Region "Methodes"

    Public Sub New(ByVal xCoord As Double?,
                   ByVal yCoord As Double?,
                   ByVal timeStamp As DateTime,
                   ByVal timeStampUTC As DateTime,
                   ByVal timeStampAsDecimalHour As Double,
                   ByVal machineName As String,
                   ByVal shakeString As String,
                   ByVal shakePercent As Integer,
                   ByVal machineType As String,
                   ByVal machineID As String,
                   ByVal workType As String,
                   ByVal workDescription As String,
                   ByVal finalWorkType As String,
                   ByVal workSite As String,
                   ByVal [operator] As String, ByVal batteryLevel As Integer,
                   ByVal isPluggedIn As Boolean,
                   ByVal pdop As Double)

        ' Backing fields are set directly because these properties are ReadOnly.
        Me._XCoord = xCoord
        Me._YCoord = yCoord
        Me.TimeStamp = timeStamp
        Me._TimeStampUTC = timeStampUTC
        Me._TimeStampAsDecimalHour = timeStampAsDecimalHour
        Me.MachineName = machineName
        Me._ShakeString = shakeString
        Me._ShakePercent = shakePercent
        Me._MachineType = machineType
        Me._MachineID = machineID
        Me.WorkType = workType
        Me.WorkDescription = workDescription
        Me.FinalWorkType = finalWorkType
        Me.WorkSite = workSite
        Me.Operator = [operator] 'Must be enabled to allow filtering by operator in sessions.
        Me.BatteryLevel = batteryLevel
        Me.IsPluggedIn = isPluggedIn
        Me.Pdop = pdop

    End Sub

    Public Sub ChangeTimeZone(ByVal newTimeZone As TimeZoneInfo)
        ' Always computed from the UTC stamp, so repeated calls do not stack offsets.
        Me.TimeStamp = TimeZoneInfo.ConvertTimeFromUtc(Me.TimeStampUTC, newTimeZone)
    End Sub

    Public Function Clone() As ValvobexLogLine
        ' Every field is a value type or a string, so the copy shares no mutable state with the
        ' original.
        Return New ValvobexLogLine(Me.XCoord, Me.YCoord, Me.TimeStamp, Me.TimeStampUTC, Me.TimeStampAsDecimalHour, Me.MachineName, Me.ShakeString, Me.ShakePercent, Me.MachineType, Me.MachineID, Me.WorkType, Me.WorkDescription, Me.FinalWorkType, Me.WorkSite, Me.Operator, Me.BatteryLevel, Me.IsPluggedIn, Me.Pdop)
    End Function

    Public Overrides Function ToString() As String
        Return $"{Me.MachineName} - {Me.TimeStamp} - {Me.ShakePercent} - {Me.WorkType} - {Me.FinalWorkType}"
    End Function

    ''' <summary>
    ''' Speed in km/h from the previous point. Returns 0 when the previous line is Nothing, a
    ''' coordinate is missing, or the points have the same time or are more than 24 seconds apart.
    ''' </summary>
    Public Function GetSpeed(previousLine As ValvobexLogLine) As Double
        If previousLine Is Nothing Then Return 0

        If Not previousLine.XCoord.HasValue OrElse Not previousLine.YCoord.HasValue Then Return 0
        If Not Me.XCoord.HasValue OrElse Not Me.YCoord.HasValue Then Return 0

        ' GeoCoordinate takes latitude first, so YCoord is latitude and XCoord is longitude.
        ' Latitudes outside -90 to 90 make it throw.
        Dim thisCoord = New GeoCoordinate(Me.YCoord.Value, Me.XCoord.Value)
        Dim prevCoord = New GeoCoordinate(previousLine.YCoord.Value, previousLine.XCoord.Value)


        ' The absolute value means the two lines can be given in either order.
        Dim timeDifferenceSeconds As Double = Math.Abs((Me.TimeStamp - previousLine.TimeStamp).TotalSeconds)
        If timeDifferenceSeconds = 0 OrElse timeDifferenceSeconds > 24 Then
            'Too big a time gap for speed calculation
            Return 0
        End If

        ' GetDistanceTo returns metres. For example, 100 m in 10 s gives 0.1 / (10/3600) = 36
        ' km/h.
        Dim distanceKilometer As Double = thisCoord.GetDistanceTo(prevCoord) / 1000
        Dim timeHours As Double = (timeDifferenceSeconds / 3600)

        Return (distanceKilometer) / (timeHours)

    End Function

#End Region


End Class
