' Presents a time adjustment entry through the same view model interface as stored events, so both
' can be listed and edited together. Text, hour and metadata properties pass through to the
' wrapped adjustment and notify on set, as in the database event view model. An adjustment has a
' date but no timestamp and no approval state. For that reason TimeStamp and IsApproved read
' Nothing, Approbation stays Undefined, and setting IsApproved throws.
Imports EvneTia

Namespace Data
    Public Class ValvobexLogTimeAdjustmentEventViewModel
        Inherits ValvobexLogEventViewModel

        Private _ValvobexLogEventAdjustment As ValvobexLogEventAdjustment

        Public ReadOnly Property ValvobexLogEventAdjustment As ValvobexLogEventAdjustment
            Get
                Return _ValvobexLogEventAdjustment
            End Get
        End Property

        Public Overrides ReadOnly Property MachineName As String
            Get
                Return ValvobexLogEventAdjustment.MachineName
            End Get
        End Property

        Public Overrides ReadOnly Property MachineID As String
            Get
                Return ValvobexLogEventAdjustment.MachineID
            End Get
        End Property

        Public Overrides ReadOnly Property TimeStamp As Date?
            Get
                ' Code that handles the base type must expect Nothing here; reading
                ' TimeStamp.Value on an adjustment throws InvalidOperationException.
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property [Date] As Date
            Get
                ' The day comes straight from the adjustment, since there is no timestamp to take
                ' it from.
                Return ValvobexLogEventAdjustment.Date
            End Get
        End Property

        Public Overrides Property EventType As String
            Get
                Return ValvobexLogEventAdjustment.EventType
            End Get
            Set(value As String)
                ValvobexLogEventAdjustment.EventType = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property EventIntervalAsDecimalHours As Double
            Get
                Return ValvobexLogEventAdjustment.EventIntervalAsDecimalHours
            End Get
            Set(value As Double)
                ValvobexLogEventAdjustment.EventIntervalAsDecimalHours = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property IsApproved As Boolean?
            Get
                ' Always Nothing, which matches the fixed Undefined value of Approbation below.
                Return Nothing
            End Get
            Set(value As Boolean?)
                ' Adjustments carry no approval state, so any attempt to approve or unapprove one
                ' fails instead of being silently dropped; code that approves items in bulk must
                ' skip this type.
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Property Worksite As String
            Get
                Return ValvobexLogEventAdjustment.Worksite
            End Get
            Set(value As String)
                ValvobexLogEventAdjustment.Worksite = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property [Operator] As String
            Get
                Return ValvobexLogEventAdjustment.Operator
            End Get
            Set(value As String)
                ValvobexLogEventAdjustment.Operator = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property Client As String
            Get
                Return ValvobexLogEventAdjustment.Client
            End Get
            Set(value As String)
                ValvobexLogEventAdjustment.Client = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property Comment As String
            Get
                Return ValvobexLogEventAdjustment.Comment
            End Get
            Set(value As String)
                ValvobexLogEventAdjustment.Comment = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides Property Metadata As Dictionary(Of String, Object)
            Get
                Return ValvobexLogEventAdjustment.Metadata
            End Get
            Set(value As Dictionary(Of String, Object))
                ValvobexLogEventAdjustment.Metadata = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Overrides ReadOnly Property Approbation As ApprobationValues
            Get
                ' This value never changes, so no property change is ever raised for it.
                Return ApprobationValues.Undefined
            End Get
        End Property

        ''' <summary>
        ''' The adjustment is stored as given, and every wrapped property reads through it
        ''' afterwards.
        ''' </summary>
        Public Sub New(valvobexLogEventAdjustment As ValvobexLogEventAdjustment)
            _ValvobexLogEventAdjustment = valvobexLogEventAdjustment
        End Sub
    End Class
End Namespace
