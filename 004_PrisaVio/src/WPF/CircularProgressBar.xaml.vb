' A spinner control that lays out nine ellipses on a circle when loaded, then uses a
' DispatcherTimer to turn a rotate transform by 36 degrees per tick while the control is visible.
' Becoming visible starts the timer and makes the control opaque. Becoming hidden or unloaded
' stops the timer, detaches the tick handler and makes the control transparent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace WPF
	Public Class CircularProgressBar
		Inherits UserControl

		Private Const NumberOfCircles As Integer = 10
		Private Const CircleRadius As Double = 50


		Private ReadOnly animationTimer As DispatcherTimer

		Public Shared ReadOnly StartupDelayProperty As DependencyProperty =
			DependencyProperty.Register("StartupDelay", GetType(Integer), GetType(CircularProgressBar), New PropertyMetadata(1000))

		Public Shared ReadOnly RotationsPerMinuteProperty As DependencyProperty =
			DependencyProperty.Register("RotationsPerMinute",
										GetType(Double),
										GetType(CircularProgressBar),
										New PropertyMetadata(60.0))


		Public Sub New()
			InitializeComponent()

			animationTimer = New DispatcherTimer(DispatcherPriority.Normal,
												 Me.Dispatcher)
		End Sub

		Public Property StartupDelay As Integer
			Get
				Return CInt(GetValue(StartupDelayProperty))
			End Get
			Set(value As Integer)
				SetValue(StartupDelayProperty, value)
			End Set
		End Property

		Public Property RotationsPerMinute As Double
			Get
				Return CDbl(GetValue(RotationsPerMinuteProperty))
			End Get
			Set(value As Double)
				SetValue(RotationsPerMinuteProperty, value)
			End Set
		End Property

		Private Sub StartDelay()

			StartSpinning(Nothing, EventArgs.Empty)
		End Sub

		Private Sub StartSpinning(sender As Object,
								  e As EventArgs)

			' Turn the start delay dispatcher off and start the spinning dispatcher
			animationTimer.Stop()

			RemoveHandler animationTimer.Tick, AddressOf StartSpinning

			' Ten ticks of 36 degrees make one turn, so the interval is 6000 / RotationsPerMinute
			' ms. The default of 60 gives 100 ms per tick and one turn per second. A value of zero
			' makes the division infinite, and CInt throws.
			animationTimer.Interval = New TimeSpan(0, 0, 0, 0, CInt(6000.0 / RotationsPerMinute))

			' Paired with the RemoveHandler in StopSpinning, so each show/hide cycle detaches the
			' handler it attached.
			AddHandler animationTimer.Tick, AddressOf HandleAnimationTick

			animationTimer.Start()
			Me.Opacity = 1
		End Sub

		Private Sub StopSpinning()
			animationTimer.Stop()
			RemoveHandler animationTimer.Tick, AddressOf HandleAnimationTick

			Me.Opacity = 0
		End Sub

		Private Sub HandleAnimationTick(sender As Object, e As EventArgs)
			SpinnerRotate.Angle = (SpinnerRotate.Angle + 36) Mod 360
		End Sub

		Private Sub HandleLoaded(sender As Object, e As RoutedEventArgs)
			SetPosition(C0, 0)
			SetPosition(Me.C1, 1)
			SetPosition(C2, 2)
			SetPosition(C3, 3)
			SetPosition(C4, 4)
			SetPosition(C5, 5)
			SetPosition(C6, 6)
			SetPosition(C7, 7)
			SetPosition(C8, 8)

		End Sub

		Private Sub SetPosition(ellipse As Shapes.Ellipse, sequence As Double)
			' Places each ellipse at angle pi*(2*sequence/10 + 1) on a circle of radius 50 centred
			' at (50, 50). Sequence 0 gives left 50, top 0, and sequence 5 gives left 50, top 100,
			' so neighbours sit 36 degrees apart, matching the tick step.
			ellipse.SetValue(
				Canvas.LeftProperty,
				CircleRadius + Math.Sin(Math.PI * ((2.0 / NumberOfCircles) * sequence + 1)) * CircleRadius
			)

			ellipse.SetValue(
				Canvas.TopProperty,
				CircleRadius + Math.Cos(Math.PI * ((2.0 / NumberOfCircles) * sequence + 1)) * CircleRadius
			)

		End Sub

		Private Sub HandleUnloaded(sender As Object, e As RoutedEventArgs)
			StopSpinning()
		End Sub

		Private Sub HandleVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
			If CBool(e.NewValue) = True Then
				StartDelay()
			Else
				StopSpinning()
			End If
		End Sub
	End Class
End Namespace
