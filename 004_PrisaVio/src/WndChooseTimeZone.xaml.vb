' Window that lists the zones from TimeZoneManager.CanadaTimeZones and tracks the chosen one,
' starting at the local zone and notifying bindings on each change. Closing succeeds only after OK
' sets DialogResult to True; every other close attempt is cancelled.
Imports System.ComponentModel
Imports System.Windows
Imports Newtonsoft.Json.Serialization

Public Class WndChooseTimeZone
    Implements INotifyPropertyChanged

    Private _TimeZones As List(Of TimeZoneInfo) = TimeZoneManager.CanadaTimeZones
    Public ReadOnly Property TimeZones As List(Of TimeZoneInfo)
        Get
            Return _TimeZones
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _selectedTimeZone As TimeZoneInfo = TimeZoneInfo.Local
    Public Property SelectedTimeZone As TimeZoneInfo
        Get
            Return _selectedTimeZone
        End Get
        Set(ByVal value As TimeZoneInfo)
            _selectedTimeZone = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedTimeZone"))
        End Set
    End Property

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub WndChooseTimeZone_OnClosing(sender As Object, e As CancelEventArgs)
        ' DialogResult is a nullable Boolean, so both Nothing and False fall to the cancel branch.
        If Me.DialogResult = True Then
        Else
            e.Cancel = True
        End If
    End Sub

End Class
