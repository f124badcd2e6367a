' A Freezable that holds one bindable Data value. Placed in resources, it can still evaluate a
' binding, so elements outside the visual tree can reach that value through the proxy.
Imports System.Windows

Namespace WPF
	Public Class BindingProxy
		Inherits Freezable

#Region " Overrides "

		''' <summary>
		''' Freezable calls this factory when it needs a new instance, such as during cloning.
		''' </summary>
		Protected Overrides Function CreateInstanceCore() As Freezable
			Return New BindingProxy()
		End Function

#End Region

#Region " Public Properties "

		' This provides a non-generic hook into which you can bind
		Public Property Data As Object
			Get
				Return GetValue(DataProperty)
			End Get
			Set(value As Object)
				SetValue(DataProperty, value)
			End Set
		End Property

#End Region

#Region " Dependency Properties "

		' Data property
		Public Shared ReadOnly DataProperty As DependencyProperty =
			DependencyProperty.Register("Data",
				GetType(Object),
				GetType(BindingProxy),
				New UIPropertyMetadata(Nothing))

#End Region

	End Class
End Namespace
