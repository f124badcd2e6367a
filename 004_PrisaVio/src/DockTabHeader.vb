' Holds a tab header's label and image. Label is a registered dependency property with a null
' default, so bindings and styles can set it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DockTabHeader
    Inherits DependencyObject

    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(DockTabHeader), New PropertyMetadata(Nothing))
    Public Property Label As String
        Get
            Return DirectCast(GetValue(LabelProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Plain backing field, so setting ImageSource raises no change notification, unlike Label.
    ''' </summary>
    Private _imageSource As ImageSource
    Public Property ImageSource As ImageSource
        Get
            Return _imageSource
        End Get
        Set(value As ImageSource)
            _imageSource = value
        End Set
    End Property

End Class
