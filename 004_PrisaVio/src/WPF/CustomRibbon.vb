' A Ribbon with an added WindowIcon dependency property, an ImageSource that defaults to Nothing,
' so a style or template can bind to an icon image.
Imports System.Windows
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media

Namespace WPF
	Public Class CustomRibbon
		Inherits Ribbon

		Public Shared ReadOnly WindowIconProperty As DependencyProperty =
			DependencyProperty.Register(NameOf(WindowIcon),
										GetType(ImageSource),
										GetType(CustomRibbon),
										New PropertyMetadata(Nothing))

		Public Property WindowIcon As ImageSource
			Get
				Return CType(GetValue(WindowIconProperty), ImageSource)
			End Get
			Set(value As ImageSource)
				SetValue(WindowIconProperty, value)
			End Set
		End Property

	End Class
End Namespace
