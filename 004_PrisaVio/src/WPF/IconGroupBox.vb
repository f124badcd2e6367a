' A group box that adds an Icon property carrying a WPF Image, stored as a dependency property so
' it can be bound or styled.
Imports System.Windows
Imports System.Windows.Controls

Namespace WPF
Public Class IconGroupBox
    Inherits GroupBox

    ''' <summary>
    ''' Registered under the name "Icon" for owner IconGroupBox; the default is Nothing, so no image
    ''' exists until one is assigned.
    ''' </summary>
    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(Image), GetType(IconGroupBox), New PropertyMetadata(Nothing))

    Public Property Icon As Image
        Get
            Return GetValue(IconProperty)
        End Get
        Set(ByVal value As Image)
            SetValue(IconProperty, value)
        End Set
    End Property
End Class
End Namespace
