' A window base for dialogs. It centres on its owner, binds to itself, and strips the minimize and
' maximize buttons once the native handle exists. After loading, it pins the height, the width or
' both to their laid-out size, as ResizeRule asks, and on closing it reactivates the owner.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Namespace WPF
	Public Class DialogWindow
		Inherits Window

#Region " Functions "

		<DllImport("user32.dll")>
		Private Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
		End Function

		<DllImport("user32.dll")>
		Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
		End Function

#End Region

#Region " Properties and Dependency Properties "

		Private Const GWL_STYLE As Integer = -16
		Private Const WS_MAXIMIZEBOX As Integer = &H10000
		Private Const WS_MINIMIZEBOX As Integer = &H20000

		Public Property ResizeRule As ResizeRules
			Get
				Return CType(GetValue(ResizeRuleProperty), ResizeRules)
			End Get
			Set(value As ResizeRules)
				SetValue(ResizeRuleProperty, value)
			End Set
		End Property

		Public Shared ReadOnly ResizeRuleProperty As DependencyProperty =
				DependencyProperty.Register("ResizeRule", GetType(ResizeRules), GetType(DialogWindow), New PropertyMetadata(ResizeRules.Both))

#End Region

		Public Sub New()
			AddHandler SourceInitialized, AddressOf Window_SourceInitialized
			DataContext = Me
			WindowStartupLocation = WindowStartupLocation.CenterOwner
			UseLayoutRounding = True
			AddHandler Loaded, AddressOf LockSizeByResizeRule
		End Sub

		Private Sub Window_SourceInitialized(sender As Object, e As EventArgs)
			Dim window As Window = CType(sender, Window)
			' The native handle only exists from SourceInitialized onward, which is why the style
			' change waits for this event.
			Dim windowHandle As IntPtr = New WindowInteropHelper(window).Handle
			Dim currentStyle As Integer = GetWindowLong(windowHandle, GWL_STYLE)
			' Clearing both bits with And Not leaves every other style flag unchanged.
			SetWindowLong(windowHandle, GWL_STYLE, currentStyle And Not WS_MAXIMIZEBOX And Not WS_MINIMIZEBOX)
		End Sub

		Protected Overrides Sub OnClosing(e As ComponentModel.CancelEventArgs)
			MyBase.OnClosing(e)
			' Returns activation to the owner window as this dialog closes.
			If Owner IsNot Nothing Then Owner.Activate()
		End Sub

		Private Sub LockSizeByResizeRule()
			' Runs on Loaded, so ActualHeight and ActualWidth hold the laid-out size. Horizontal
			' fixes the height so only the width can change, Vertical fixes the width, None fixes
			' both, and Both leaves them free.
			If ResizeRule = ResizeRules.Horizontal Or ResizeRule = ResizeRules.None Then
				Me.MinHeight = Me.ActualHeight
				Me.MaxHeight = Me.ActualHeight
			End If
			If ResizeRule = ResizeRules.Vertical Or ResizeRule = ResizeRules.None Then
				Me.MinWidth = Me.ActualWidth
				Me.MaxWidth = Me.ActualWidth
			End If
		End Sub

#Region " Enums "

		Public Enum ResizeRules
			Vertical
			Horizontal
			Both
			None
		End Enum

#End Region

	End Class
End Namespace
