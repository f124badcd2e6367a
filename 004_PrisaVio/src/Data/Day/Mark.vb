' Holds one mark's angle, opacity and size, all fixed at construction and read-only afterwards.
Namespace Data.Day
Public Class Mark
	Private _Angle As Double
	Private _Opacity As Double
	Private _Size As MarkSize

	Public ReadOnly Property Angle As Double
		Get
			Return _Angle
		End Get
	End Property

	Public ReadOnly Property Opacity As Double
		Get
			Return _Opacity
		End Get
	End Property

	Public ReadOnly Property Size As MarkSize
		Get
			Return _Size
		End Get
	End Property

	Public Enum MarkSize
		Small
		Medium
		Large
	End Enum

	''' <summary>
	''' When the caller omits the size, it falls back to Small.
	''' </summary>
	Public Sub New(angle As Double, opacity As Double, Optional size As MarkSize = MarkSize.Small)
		_Angle = angle
		_Opacity = opacity
		_Size = size
	End Sub
End Class
End Namespace
