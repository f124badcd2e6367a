' Stand-in for ComponentOne's C1.WPF.Input.C1MultiSelect (C1.WPF.Input.4.5.2.dll), a drop-down list whose items are
' ticked. A plain control: it holds its items, the ticked ones and whether its list is open.

Imports System.Collections.ObjectModel

Namespace C1.WPF.Input

    Public Class C1MultiSelect
        Inherits ItemsControl

        Public Shared ReadOnly IsDroppedDownProperty As DependencyProperty = DependencyProperty.Register("IsDroppedDown", GetType(Boolean), GetType(C1MultiSelect))

        Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)

        Public Property IsDroppedDown As Boolean
            Get
                Return CBool(GetValue(IsDroppedDownProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsDroppedDownProperty, value)
            End Set
        End Property

    End Class

End Namespace
