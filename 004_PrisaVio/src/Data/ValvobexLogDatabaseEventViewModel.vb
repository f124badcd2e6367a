' Wraps a stored log event record for display and editing, and adds a distance and a flag that are
' fixed when the object is built. Most properties read straight from the wrapped record. Each
' setter writes the new value into that record and then raises PropertyChanged. Approbation is
' derived from the record's exclusion and approval fields, so the IsApproved setter announces both
' names. Overlaps compares the record's start time plus its length in decimal hours against a time
' window.
Imports EvneTia

Namespace Data
    Public Class ValvobexLogDatabaseEventViewModel
        Inherits ValvobexLogEventViewModel

        ''' <summary>
        ''' The record that every override reads and writes; it is assigned only in the constructor,
        ''' so all edits made here pass through to it.
        ''' </summary>
        Private _ValvobexLogEvent As ValvobexLogEvent
        ''' <summary>
        ''' Distance and IsFlagged are set once in the constructor and have no setters, so they
        ''' never raise PropertyChanged.
        ''' </summary>
        Private _Distance As Double
        Private _IsFlagged As Boolean

        Public ReadOnly Property ValvobexLogEvent As ValvobexLogEvent
            Get
                Return _ValvobexLogEvent
            End Get
        End Property

        Public ReadOnly Property Distance As Double
            Get
                Return _Distance
            End Get
        End Property

        Public ReadOnly Property IsFlagged As Boolean
            Get
                Return _IsFlagged
            End Get
        End Property

        Public Overrides ReadOnly Property MachineName As String
            Get
                Return ValvobexLogEvent.MachineName
            End Get
        End Property

        Public Overrides ReadOnly Property MachineID As String
            Get
                Return ValvobexLogEvent.MachineID
            End Get
        End Property

        Public Overrides ReadOnly Property TimeStamp As Date?
            Get
                ' The base type allows Nothing because the adjustment view model has no timestamp;
                ' here the value is taken from the record.
                Return ValvobexLogEvent.TimeStamp
            End Get
        End Property

        Public Overrides ReadOnly Property [Date] As Date
            Get
                ' Drops the time of day, so an event at 14:30 gives that same day at 00:00.
                Return ValvobexLogEvent.TimeStamp.Date
            End Get
        End Property

        Public Overrides Property EventType As String
            Get
                Return ValvobexLogEvent.EventType
            End Get
            Set(value As String)
                ValvobexLogEvent.EventType = value
                RaisePropertyChanged()
            End Set
        End Property

        Public ReadOnly Property EventDescription As String
            Get
                Return ValvobexLogEvent.EventDescription
            End Get
        End Property

        Public Overrides Property Worksite As String
            Get
                Return ValvobexLogEvent.Worksite
            End Get
            Set(value As String)
                ValvobexLogEvent.Worksite = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property [Operator] As String
            Get
                Return ValvobexLogEvent.Operator
            End Get
            Set(value As String)
                ValvobexLogEvent.Operator = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property Client As String
            Get
                Return ValvobexLogEvent.Client
            End Get
            Set(value As String)
                ValvobexLogEvent.Client = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property EventIntervalAsDecimalHours As Double
            Get
                Return ValvobexLogEvent.EventIntervalAsDecimalHours
            End Get
            Set(value As Double)
                ValvobexLogEvent.EventIntervalAsDecimalHours = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property IsApproved As Boolean?
            Get
                Return ValvobexLogEvent.IsApproved
            End Get
            Set(value As Boolean?)
                ValvobexLogEvent.IsApproved = value
                RaisePropertyChanged()
                ' Approbation has no setter and is computed from IsApproved, so its change is
                ' announced here by name; without this, a bound status display would keep showing
                ' the old value.
                RaisePropertyChanged("Approbation")
            End Set
        End Property

        Public Overrides Property Comment As String
            Get
                Return ValvobexLogEvent.Comment
            End Get
            Set(value As String)
                ValvobexLogEvent.Comment = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property Metadata As Dictionary(Of String, Object)
            Get
                Return ValvobexLogEvent.Metadata
            End Get
            Set(value As Dictionary(Of String, Object))
                ValvobexLogEvent.Metadata = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides ReadOnly Property Approbation As ApprobationValues
            Get
                ' Exclusion is tested first, so an excluded record reports Excluded even when
                ' IsApproved is True. The Nothing check must come before the truth test, because a
                ' Nothing condition counts as false and would otherwise fall through to Unpaid.
                If ValvobexLogEvent.IsExcluded Then
                    Return ApprobationValues.Excluded
                ElseIf ValvobexLogEvent.IsApproved Is Nothing Then
                    Return ApprobationValues.Undefined
                ElseIf ValvobexLogEvent.IsApproved Then
                    Return ApprobationValues.Paid
                Else
                    Return ApprobationValues.Unpaid
                End If
            End Get
        End Property

        ''' <summary>
        ''' Stores the three values as given; nothing here checks them or recomputes the distance
        ''' later.
        ''' </summary>
        Public Sub New(valvobexLogEvent As ValvobexLogEvent, distance As Double, isFlagged As Boolean)
            _ValvobexLogEvent = valvobexLogEvent
            _Distance = distance
            _IsFlagged = isFlagged
        End Sub

        ''' <summary>
        ''' Tests whether this event overlaps the window. It is true when
        ''' the event starts inside the window, ends inside it, or covers the whole window. An event
        ''' that only touches a window edge does not count. Example: an event at 09:00 lasting 1.5
        ''' hours ends at 10:30. It overlaps the window 10:00 to 11:00 because its end lies inside.
        ''' The event 08:00 to 10:00 does not overlap the window 10:00 to 12:00.
        ''' </summary>
        Public Function Overlaps(startTime As Date, endTime As Date) As Boolean
            ' Value is read without a check, which relies on this subclass taking TimeStamp from
            ' the record.
            Dim eventStart As Date = TimeStamp.Value
            ' Fractional hours become minutes, so an interval of 0.25 adds 15 minutes to the
            ' start.
            Dim eventEnd As Date = TimeStamp.Value.AddHours(EventIntervalAsDecimalHours)
            ' The third clause uses inclusive comparisons, so an event of 10:00 to 11:00 against a
            ' window of 10:00 to 11:00 still counts, though neither endpoint lies strictly inside.
            If (startTime < eventStart AndAlso eventStart < endTime) OrElse
                    (startTime < eventEnd AndAlso eventEnd < endTime) OrElse
                    (startTime >= eventStart AndAlso endTime <= eventEnd) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function ToString() As String
            ' The text comes entirely from the wrapped record.
            Return ValvobexLogEvent.ToString
        End Function
    End Class
End Namespace
