Imports System.Windows
Imports System.Windows.Controls

Namespace Management
Public Class DataGridComboBoxColumn
    Inherits System.Windows.Controls.DataGridComboBoxColumn

    Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim comboBox As FrameworkElement = MyBase.GenerateElement(cell, dataItem)
        comboBox.VerticalAlignment = VerticalAlignment.Center
        comboBox.Margin = New Thickness(2, 0, 2, 0)
        Return comboBox
    End Function

    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim comboBox As ComboBox = CType(MyBase.GenerateEditingElement(cell, dataItem), ComboBox)
        comboBox.VerticalContentAlignment = VerticalAlignment.Center
        comboBox.Padding = New Thickness(2, 0, 2, 0)
        Return comboBox
    End Function

    Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
        Dim editCombo As ComboBox = DirectCast(editingElement, ComboBox)
        If editCombo Is Nothing Then
            Return Nothing
        End If
        ' Opening the list as editing starts lets the user pick a value without a second click.
        editCombo.IsDropDownOpen = True
        editCombo.Focus()
        ' The grid keeps this unedited value to restore it if the edit is cancelled.
        Return editCombo.SelectedItem
    End Function
End Class
End Namespace
