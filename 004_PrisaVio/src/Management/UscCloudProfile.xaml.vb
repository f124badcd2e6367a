Imports EvneTia
Imports PrisaVio.WPF

Namespace Management
Partial Public Class UscCloudProfile
    Private Sub CloudDataGrid_OnSelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs)
        Dim dg As C1.WPF.DataGrid.C1DataGrid = DirectCast(sender, C1.WPF.DataGrid.C1DataGrid)
        ' The grid's DataContext must be a CloudProfilesViewModel or the cast throws.
        Dim vm As CloudProfilesViewModel = DirectCast(dg.DataContext, CloudProfilesViewModel)
        ' OfType drops selected objects of other types; ToList hands the view model a snapshot of
        ' the selection.
        vm.SelectedCloudItems = dg.SelectedItems.OfType(Of CloudProfilesViewModel.CloudItem)().ToList
    End Sub

    Private Sub LocalDataGrid_OnSelectionChanged(sender As Object, e As C1.WPF.DataGrid.DataGridSelectionChangedEventArgs)
        Dim dg As C1.WPF.DataGrid.C1DataGrid = DirectCast(sender, C1.WPF.DataGrid.C1DataGrid)
        Dim vm As CloudProfilesViewModel = DirectCast(dg.DataContext, CloudProfilesViewModel)
        vm.SelectedLocalItems = dg.SelectedItems.OfType(Of ListProfile)().ToList
    End Sub
End Class
End Namespace
