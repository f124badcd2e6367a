' An immutable pairing of a value with a display label, both fixed at construction, for listing
' items by text while keeping the value.
Namespace WPF
	Public Class LabeledItem(Of T)

		Public ReadOnly Property Item As T
			Get
				Return _Item
			End Get
		End Property
		Private _Item As T

		Public ReadOnly Property Label As String
			Get
				Return _Label
			End Get
		End Property

		Private _Label As String

		Public Sub New(item As T, label As String)
			_Item = item
			_Label = label
		End Sub


	End Class
End Namespace
