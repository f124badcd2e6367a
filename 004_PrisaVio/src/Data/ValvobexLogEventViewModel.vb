' Defines the common shape of a log entry as it is shown in lists, so stored events and time
' adjustments can sit in one collection and be bound the same way. Subclasses supply every data
' property. This class keeps only the selection state and the change notification that they all
' call.
Imports System.ComponentModel
Imports EvneTia

Namespace Data
    Public MustInherit Class ValvobexLogEventViewModel
        Implements INotifyPropertyChanged

        Public Enum ApprobationValues
            Undefined
            Paid
            Unpaid
            Excluded
        End Enum

        Private _isSelected As Boolean

        Public MustOverride ReadOnly Property MachineName As String
        Public MustOverride ReadOnly Property MachineID As String
        Public MustOverride ReadOnly Property TimeStamp As Date?
        Public MustOverride ReadOnly Property [Date] As Date
        Public MustOverride Property EventType As String
        Public MustOverride Property EventIntervalAsDecimalHours As Double
        Public MustOverride Property IsApproved As Boolean?
        Public MustOverride Property Worksite As String
        Public MustOverride Property [Operator] As String
        Public MustOverride Property Client As String
        Public MustOverride Property Comment As String
        Public MustOverride Property Metadata As Dictionary(Of String, Object)
        Public MustOverride ReadOnly Property Approbation As ApprobationValues

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Selection lives only in the view model, not in the wrapped record, and its event is
        ''' raised even when the value does not change.
        ''' </summary>
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' CallerMemberName fills in the calling property's name, so setters call this with no
        ''' argument; pass a name explicitly to announce a derived property such as Approbation.
        ''' </summary>
        Protected Sub RaisePropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
