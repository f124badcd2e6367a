' A dialog that picks the time at which an interval is split into two events, and the event type
' for each part. The constructor fixes start and end, presets the split time, and gives both parts
' the current type before InitializeComponent, so the bindings start from these values. OK accepts
' only a split time strictly inside the interval. Otherwise it shows a message and keeps the
' window open. After a True DialogResult, SplitTime, Event1 and Event2 hold the choices.
Imports System.ComponentModel
Imports System.Windows
Imports PrisaVio.WPF

Namespace Data

    Partial Public Class WndSplitEvent
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' This is set only in the constructor and is the exclusive lower bound for SplitTime.
        ''' </summary>
        Public ReadOnly Property StartTime As Date

        Public Property SplitTime As Date
            Get
                Return _splitTime
            End Get
            Set(value As Date)
                _splitTime = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SplitTime)))
            End Set
        End Property

        ''' <summary>
        ''' This is set only in the constructor and is the exclusive upper bound for SplitTime.
        ''' </summary>
        Public ReadOnly Property EndTime As Date

        ''' <summary>
        ''' This is the caller's own list, stored by reference without a copy.
        ''' </summary>
        Public ReadOnly Property ExistingEventTypes As List(Of String)

        Public Property Event1 As String
            Get
                Return _event1
            End Get
            Set(value As String)
                _event1 = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Event1)))
            End Set
        End Property

        Public Property Event2 As String
            Get
                Return _event2
            End Get
            Set(value As String)
                _event2 = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Event2)))
            End Set
        End Property

        Public Sub New(startTime As Date, splitTime As Date, endTime As Date, existingEventTypes As List(Of String), currentEventType As String)
            Me._StartTime = startTime
            ' Setting through the property raises PropertyChanged, but nothing is subscribed yet
            ' because InitializeComponent has not run.
            Me.SplitTime = splitTime
            Me._EndTime = endTime
            Me._ExistingEventTypes = existingEventTypes
            ' Both parts start with the current type, so leaving the combos untouched keeps the
            ' original type on each side.
            Me.Event1 = currentEventType
            Me.Event2 = currentEventType
            ' Cet appel est requis par le concepteur.
            InitializeComponent()
        End Sub

        Private _splitTime As Date
        Private _event1 As String
        Private _event2 As String

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' There is no Handles clause, so the XAML must attach this handler to the OK button.
        ''' </summary>
        Private Sub BtnOK_OnClick(sender As Object, e As Windows.RoutedEventArgs)
            ' Both bounds are excluded. For example, with start 08:00 and end 12:00, a split at
            ' 08:00 or 12:00 is refused and 08:01 is accepted.
            Try
                ' Valider les données
                If Me.SplitTime <= Me.StartTime OrElse Me.SplitTime >= Me.EndTime Then Throw New ApplicationException(My.Resources.Resources.SplitTimeMustBeBetweenStartAndEnd)
                ' Ok
                Me.DialogResult = True
                Me.Close()
            Catch ex As ApplicationException
                ' Any ApplicationException, such as the range check above, is shown as a message
                ' and the dialog stays open for correction.
                MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End Sub

        Private Sub WndSplitEvent_OnLoaded(sender As Object, e As Windows.RoutedEventArgs)
            ' The first event-type combo gets focus on load.
            Me.cboEvent1.Focus()
        End Sub

    End Class

End Namespace
