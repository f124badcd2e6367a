' Wraps a value with a check state and an enabled flag for binding in lists, and raises
' PropertyChanged on every set, even when the value does not change.
Imports System.ComponentModel

Namespace WPF
	Public Class CheckedItem(Of T)
		Implements INotifyPropertyChanged

#Region " Properties "

		Private _Item As T

		Public ReadOnly Property Item As T
			Get
				Return _Item
			End Get
		End Property

		Public Property IsChecked As Boolean
			Get
				Return _isChecked
			End Get
			Set(value As Boolean)
				' While disabled, attempts to check are ignored and raise no event; unchecking
				' still goes through.
				If value = True AndAlso Not IsEnabled Then Return
				_isChecked = value
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
			End Set
		End Property

		Private _isChecked As Boolean

		Public Property IsEnabled As Boolean
			Get
				Return _isEnabled
			End Get
			Set(value As Boolean)
				_isEnabled = value
				' Disabling first unchecks the item, so listeners get IsChecked before IsEnabled.
				If value = False Then IsChecked = False
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
			End Set
		End Property

		Private _isEnabled As Boolean = True

#End Region

#Region " Events "

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

		Public Sub New(item As T, isChecked As Boolean)
			Me._isChecked = isChecked
			Me._Item = item
		End Sub

	End Class
End Namespace
