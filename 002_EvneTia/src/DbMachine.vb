Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' DB Machine
''' </summary>
Public Class DbMachine
    ''' <summary>
    ''' Machine Name
    ''' </summary>
    Public ReadOnly Property Name As String

    ''' <summary>
    ''' Machine Type
    ''' </summary>
    Public Property Type As String

    ''' <summary>
    ''' Estimated Weekly Hours
    ''' </summary>
    Public Property WeeklyHours As Double?

    ''' <summary>
    ''' Is this machine a 24 hour?
    ''' </summary>
    Public Property Is24Hour As Boolean

    ''' <summary>
    ''' Machine contractor (<see cref="Contractor"/> object)
    ''' </summary>
    Public Property Contractor As Contractor

    ''' <summary>
    ''' Machine supervisor (<see cref="Supervisor"/> object)
    ''' </summary>
    Public Property Supervisor As Supervisor

    ''' <summary>
    ''' Creates a new DB Machine
    ''' </summary>
    ''' <param name="name">The machine name</param>
    ''' <param name="type">The machine type</param>
    ''' <param name="weeklyHours">The estimated weekly hours for this machine</param>
    ''' <param name="is24Hour">Is this machine a 24h machine?</param>
    ''' <param name="contractor">The machine contractor (<see cref="Contractor"/> object or null)</param>
    ''' <param name="supervisor">The machine supervisor (<see cref="Supervisor"/> object or null)</param>
    Public Sub New(ByVal name As String, ByVal type As String, ByVal weeklyHours As Double?, ByVal is24Hour As Boolean, Optional ByVal contractor As Contractor = Nothing, Optional ByVal supervisor As Supervisor = Nothing)
        ' Name has no setter and is fixed here; type, hours, the 24-hour flag, contractor and
        ' supervisor stay writable.
        Me.Name = name
        Me.Type = type
        ' Nothing means no weekly hours estimate, which is distinct from 0.
        Me.WeeklyHours = weeklyHours
        Me.Is24Hour = is24Hour
        ' Contractor and supervisor are Nothing when omitted. This class raises no change
        ' notifications, so later edits do not reach bound views.
        Me.Contractor = contractor
        Me.Supervisor = supervisor
    End Sub
End Class
