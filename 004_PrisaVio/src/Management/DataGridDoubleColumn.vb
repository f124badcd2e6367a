' Provides a DataGrid column for Double values: cells display a bound TextBlock and edit through a
' spinner-less Xceed DoubleUpDown that shares the column's binding, format and range. The column's
' format string is pushed into its binding whenever the binding is replaced, so display text
' follows it as well. When editing starts from a keystroke, PrepareCellForEdit uses the recursive
' FindChild search to reach the TextBox inside the DoubleUpDown's template and seed it with the
' typed text.
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit

Namespace Management
    Public Class DataGridDoubleColumn
        Inherits DataGridTextColumn

        ''' <summary>
        ''' Used both as the binding's StringFormat and as the editor's FormatString, so display and
        ''' edit text are formatted alike.
        ''' </summary>
        Public Property FormatString As String = ""
        Public Property Maximum As Double = Double.MaxValue
        Public Property Minimum As Double = Double.MinValue
        Public Property TextAlignment As TextAlignment
        ''' <summary>
        ''' Runs each time the column's Binding is assigned, copying the current FormatString onto
        ''' the new binding.
        ''' </summary>
        Protected Overrides Sub OnBindingChanged(oldBinding As System.Windows.Data.BindingBase, newBinding As System.Windows.Data.BindingBase)
            MyBase.OnBindingChanged(oldBinding, newBinding)
            newBinding.StringFormat = FormatString
        End Sub

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Dim element = New TextBlock()
            Dim binding = Me.Binding
            ' Without a column binding the display cell stays empty rather than keeping any
            ' earlier binding.
            If binding IsNot Nothing Then
                System.Windows.Data.BindingOperations.SetBinding(element, TextBlock.TextProperty, binding)
            Else
                System.Windows.Data.BindingOperations.ClearBinding(element, TextBlock.TextProperty)

            End If
            element.Margin = New Thickness(4, 2, 4, 2)
            element.VerticalAlignment = VerticalAlignment.Center
            ' Applies the column's alignment only to the read-only display; the editor is always
            ' left-aligned.
            element.TextAlignment = TextAlignment
            Return element
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            ' Minimum and Maximum default to the full Double range, so a column that sets neither is not clamped.
            Dim element = New DoubleUpDown With {
                .Maximum = Maximum,
                .Minimum = Minimum,
                               .FormatString = FormatString,
                .ShowButtonSpinner = False
            }
            Dim binding = Me.Binding
            If binding IsNot Nothing Then
                System.Windows.Data.BindingOperations.SetBinding(element, DoubleUpDown.ValueProperty, binding)
            Else
                System.Windows.Data.BindingOperations.ClearBinding(element, DoubleUpDown.ValueProperty)
            End If
            element.AutoSelectBehavior = AutoSelectBehavior.OnFocus
            element.VerticalContentAlignment = VerticalAlignment.Center
            ' FindResource searches upward from the cell and then the application resources, so a
            ' "NumericUpDownFixed" style must be reachable from the grid.
            element.Style = cell.FindResource("NumericUpDownFixed")
            element.BorderThickness = New Thickness(0)
            element.Padding = New Thickness(0)
            element.Focusable = True
            element.TextAlignment = TextAlignment.Left
            Return element
        End Function

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            Dim typedElement As DoubleUpDown = DirectCast(editingElement, DoubleUpDown)
            If typedElement Is Nothing Then
                Return Nothing
            End If
            typedElement.Focus()
            ' When editing was started by typing, that first character becomes the TextBox content
            ' and the caret moves after it, so the keystroke is kept rather than dropped.
            If TypeOf editingEventArgs Is Input.TextCompositionEventArgs Then
                FindChild(Of Controls.TextBox)(typedElement, "").Text = CType(editingEventArgs, Input.TextCompositionEventArgs).Text
                FindChild(Of Controls.TextBox)(typedElement, "").CaretIndex = CType(editingEventArgs, Input.TextCompositionEventArgs).Text.Length
            End If
            ' The DataGrid keeps this value as the unedited value it restores if the edit is
            ' cancelled.
            Return typedElement.Value
        End Function

        ''' <summary>
        ''' Depth-first search of the visual tree that returns the first descendant of type T,
        ''' optionally with a matching Name. A child of type T whose name differs is skipped without
        ''' searching inside it. With an empty name, a DoubleUpDown returns the first TextBox in its
        ''' template.
        ''' </summary>
        Public Function FindChild(Of T As DependencyObject)(parent As DependencyObject, Optional childName As String = "") As T
            If parent Is Nothing Then Return Nothing
            Dim foundChild As T = Nothing
            For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child = System.Windows.Media.VisualTreeHelper.GetChild(parent, i)

                Dim typedChild = TryCast(child, T)

                If typedChild Is Nothing Then
                    foundChild = FindChild(Of T)(child, childName)
                    If foundChild IsNot Nothing Then Exit For
                Else
                    If Not String.IsNullOrEmpty(childName) Then
                        Dim frameworkElement = TryCast(child, FrameworkElement)
                        ' If the child's name is set for search
                        If frameworkElement IsNot Nothing AndAlso frameworkElement.Name = childName Then
                            foundChild = DirectCast(child, T)
                            Exit For
                        End If
                    Else
                        foundChild = DirectCast(child, T)
                        Exit For
                    End If
                End If
            Next
            Return foundChild
        End Function

    End Class
End Namespace
