Imports System.Windows
Imports System.Windows.Controls

Namespace Management
Public Class DataGridCheckBoxColumn
    Inherits System.Windows.Controls.DataGridCheckBoxColumn

    Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim checkBox As CheckBox = CType(MyBase.GenerateElement(cell, dataItem), CheckBox)
        checkBox.VerticalAlignment = VerticalAlignment.Center
        ' The column's IsThreeState is copied onto each generated checkbox so display and editing
        ' cells accept the same states.
        checkBox.IsThreeState = IsThreeState
        Return checkBox
    End Function

    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim checkBox As CheckBox = CType(MyBase.GenerateEditingElement(cell, dataItem), CheckBox)
        checkBox.VerticalContentAlignment = VerticalAlignment.Center
        checkBox.IsThreeState = IsThreeState
        Return checkBox
    End Function

    Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
        Dim editCheckBox As CheckBox = DirectCast(editingElement, CheckBox)
        If editCheckBox Is Nothing Then
            Return Nothing
        End If
        editCheckBox.Focus()
        ' The grid keeps this unedited value for a cancelled edit; in three-state mode it can be
        ' Nothing.
        Return editCheckBox.IsChecked
    End Function
End Class
End Namespace
