' Carries a selected hour range and whether a right click made the selection; all three values are
' fixed at construction and exposed read-only.
Namespace Data.Day
Public Class HourRangeSelectedEventArgs
	Inherits EventArgs

	Private _StartHour As Double
	Private _EndHour As Double
	Private _IsRightClick As Boolean

	Public ReadOnly Property StartHour As Double
		Get
			Return _StartHour
		End Get
	End Property

	Public ReadOnly Property EndHour As Double
		Get
			Return _EndHour
		End Get
	End Property

	Public ReadOnly Property IsRightClick As Boolean
		Get
			Return _IsRightClick
		End Get
	End Property

	''' <summary>
	''' Values are stored as given, with no check that the start hour precedes the end hour.
	''' </summary>
	Public Sub New(ByVal startHour As Double, ByVal endHour As Double, ByVal isRightClick As Boolean)
		_StartHour = startHour
		_EndHour = endHour
		_IsRightClick = isRightClick
	End Sub
End Class
End Namespace
