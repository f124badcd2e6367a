' Stand-in for ComponentOne's C1.WPF.Input.C1MultiSelect (C1.WPF.Input.4.5.2.dll), a list whose items are ticked. WPF's
' own ListBox in multiple selection: each item shows a tick bound to its selection, so clicking an item ticks or unticks
' it, and SelectedItems holds the ticked items both ways. The list is always open; IsDroppedDown only holds its value.

Imports System.Windows.Controls.Primitives

Namespace C1.WPF.Input

    Public Class C1MultiSelect
        Inherits ListBox

        Public Shared ReadOnly IsDroppedDownProperty As DependencyProperty = DependencyProperty.Register("IsDroppedDown", GetType(Boolean), GetType(C1MultiSelect))

        Public Sub New()
            SelectionMode = SelectionMode.Multiple
            ' Each item: a tick bound to the item's selection, then the item as DisplayMemberPath shows it.
            Dim tick As New FrameworkElementFactory(GetType(CheckBox))
            tick.SetBinding(ToggleButton.IsCheckedProperty, New Binding(NameOf(ListBoxItem.IsSelected)) With {.RelativeSource = RelativeSource.TemplatedParent, .Mode = BindingMode.TwoWay})
            tick.SetValue(FrameworkElement.MarginProperty, New Thickness(2, 2, 6, 2))
            Dim panel As New FrameworkElementFactory(GetType(StackPanel))
            panel.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            panel.AppendChild(tick)
            panel.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Dim itemStyle As New Style(GetType(ListBoxItem))
            itemStyle.Setters.Add(New Setter(TemplateProperty, New ControlTemplate(GetType(ListBoxItem)) With {.VisualTree = panel}))
            ItemContainerStyle = itemStyle
        End Sub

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
