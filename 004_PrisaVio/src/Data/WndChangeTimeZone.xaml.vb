' Dialog for picking a time zone from TimeZoneManager.CanadaTimeZones and confirming it behind a
' warning prompt. SelectedTimeZone starts as the machine's local zone and notifies bindings on
' every set. OK sets DialogResult True only after the user accepts the warning, while Cancel sets
' it False.
Imports System.ComponentModel
Imports System.Windows
Imports PrisaVio.My.Resources

Namespace Data
	Public Class WndChangeTimeZone
		Inherits PrisaVio.WPF.DialogWindow
		Implements INotifyPropertyChanged

		Public ReadOnly Property TimeZones As List(Of TimeZoneInfo) = TimeZoneManager.CanadaTimeZones

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		Private _selectedTimeZone As TimeZoneInfo = TimeZoneInfo.Local

		Public Property SelectedTimeZone As TimeZoneInfo
			Get
				Return _selectedTimeZone
			End Get
			Set
				_selectedTimeZone = Value
				' Raised even when the new value equals the old one.
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedTimeZone)))
			End Set
		End Property

		Public Sub New()
			InitializeComponent()
		End Sub

		Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
			' Only an explicit No answer keeps the dialog open.
			If MessageBox.Show(Me, ChangeTimeZoneWarning, ChangeTimeZone, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) <> MessageBoxResult.No Then
				DialogResult = True
				Close()
			End If
		End Sub

		Private Sub BtnCancel_OnClick(sender As Object, e As RoutedEventArgs)
			DialogResult = False
			Close()
		End Sub
	End Class
End Namespace
