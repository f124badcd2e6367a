' A dialog that holds the settings for automatic splitting: how pauses are detected, interval,
' shake and speed limits, and whether pauses decide paid or unpaid time. Each setting is a
' property backed by a private field that raises PropertyChanged when set, so XAML bindings can
' read and write it both ways. OK and Cancel only set DialogResult and close the window. No
' setting is validated here, so whatever the bindings last wrote is what the properties hold
' afterwards.
Imports System.ComponentModel
Imports PrisaVio.Config
Imports PrisaVio.WPF

Namespace Data

    Partial Public Class WndAutoSplit
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' No setting is assigned here, so each one starts at its type default until a binding or
        ''' caller sets it: zero, False, or the enum value 0.
        ''' </summary>
        Public Sub New()

            ' Cet appel est requis par le concepteur.
            InitializeComponent()

            ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        End Sub

        ''' <summary>
        ''' The XAML bindings subscribe to this event so they can refresh the controls when a
        ''' setting changes in code.
        ''' </summary>
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Public Property PauseDetectionType As PauseDetectionType
            Get
                Return _pauseDetectionType
            End Get
            Set(value As PauseDetectionType)
                _pauseDetectionType = value
                ' The event is raised on every assignment, even when the value has not changed, so
                ' bound controls always resync.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PauseDetectionType)))
            End Set
        End Property

        Public Property MinimumInterval As Double
            Get
                Return _minimumInterval
            End Get
            Set(value As Double)
                _minimumInterval = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MinimumInterval)))
            End Set
        End Property

        Public Property MaximumShake As Integer
            Get
                Return _maximumShake
            End Get
            Set(value As Integer)
                _maximumShake = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MaximumShake)))
            End Set
        End Property

        Public Property MaximumSpeed As Integer
            Get
                Return _maximumSpeed
            End Get
            Set(value As Integer)
                _maximumSpeed = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MaximumSpeed)))
            End Set
        End Property

        Public Property PaidUnpaidDependingOnPausesDetected As Boolean
            Get
                Return _paidUnpaidDependingOnPausesDetected
            End Get
            Set(value As Boolean)
                _paidUnpaidDependingOnPausesDetected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PaidUnpaidDependingOnPausesDetected)))
            End Set
        End Property

        ''' <summary>
        ''' These fields store the settings for the properties above, and they are read and written
        ''' only through those properties.
        ''' </summary>
        Private _pauseDetectionType As PauseDetectionType
        Private _minimumInterval As Double
        Private _maximumShake As Integer
        Private _maximumSpeed As Integer
        Private _paidUnpaidDependingOnPausesDetected As Boolean

        Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
            ' True marks the settings as confirmed for whoever called ShowDialog.
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
            ' False marks the dialog as dismissed, but the properties keep any values the bindings
            ' already wrote.
            Me.DialogResult = False
            Me.Close()
        End Sub
    End Class

End Namespace
