' Supplies the commands behind the data control's edit actions. Each command's Execute hands an
' async body to UscData.RunWithExceptionHandling, and subclasses fill in that body. The grid
' reference arrives only when the control raises Loaded, and from then on every grid selection
' change raises CanExecuteChanged so bound buttons re-query. Edit commands are enabled only when
' the view model allows user edits and the grid has a group row or a ValvobexLogEventViewModel
' selected.
Imports System.Windows.Markup
Imports C1.WPF
Imports GMap.NET.WindowsPresentation
Imports EvneTia
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports PrisaVio.Data
Imports EvneTia.SQLite
Imports System.Windows.Threading
Imports C1.WPF.DataGrid
Imports Newtonsoft.Json
Imports System.Math


Namespace Data
Partial Public Class UscData
    Inherits UserControl

    Private MustInherit Class ExceptionHandlingCommand
        Implements ICommand


        Protected WithEvents _uscData As UscData


        ''' <summary>
        ''' Declared WithEvents, so assigning this field attaches DataGrid_SelectionChanged to the
        ''' new grid and detaches it from any previous one.
        ''' </summary>
        Protected WithEvents _dataGrid As C1DataGrid

        ''' <summary>
        ''' The grid is read here rather than in the constructor, so subclass CanExecute checks that
        ''' touch _dataGrid assume the control has already loaded.
        ''' </summary>
        Private Sub UscData_Loaded(sender As Object, e As EventArgs) Handles _uscData.Loaded
            _dataGrid = _uscData.dataGrid
        End Sub

        Public Sub New(uscData As UscData)
            _uscData = uscData
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Protected Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Public MustOverride Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Execute itself returns nothing, so errors from the awaited body are left to
            ' RunWithExceptionHandling.
            _uscData.RunWithExceptionHandling(Async Function()
                                                  Await ExecuteWithExceptionHandling(parameter)
                                              End Function)
        End Sub

        Protected MustOverride Function ExecuteWithExceptionHandling(parameter As Object) As Task

        ''' <summary>
        ''' Selection decides whether the edit commands are enabled, so each change prompts bound
        ''' controls to call CanExecute again.
        ''' </summary>
        Private Sub DataGrid_SelectionChanged(sender As Object, e As DataGridSelectionChangedEventArgs) Handles _dataGrid.SelectionChanged
            Me.RaiseCanExecuteChanged()
        End Sub

    End Class

    Private MustInherit Class EditCommand
        Inherits ExceptionHandlingCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' A missing view model disables editing the same way as one that forbids user edits.
            If _uscData.DataViewModel Is Nothing OrElse Not _uscData.DataViewModel.CanUserEdit Then
                Return False
            End If
            Return True
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandling(parameter As Object) As Task
            ' Execute can arrive without a fresh CanExecute query, so the check is repeated;
            ' Me.CanExecute dispatches to the subclass override and so includes its selection
            ' test, and when it fails the command does nothing.
            If Me.CanExecute(parameter) Then
                Await ExecuteWithExceptionHandlingIfAuthorized(parameter)
            End If
        End Function

        Protected MustOverride Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task


    End Class

    Private Class EditSelectedEventCommentCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then Return False
            ' Group rows appear in Selection.SelectedRows but not in SelectedItems, so a selected
            ' group header alone is enough to enable the command.
            If _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow).Any Then Return True
            If _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel).Any Then Return True
            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            Await _uscData.EditSelectedRowsComment()
        End Function

    End Class

    Private Class EditSelectedEventsCustomColumnCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyBase.CanExecute(parameter) Then Return False
            If _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow).Any Then Return True
            If _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel).Any Then Return True
            Return False
        End Function

        Protected Overrides Async Function ExecuteWithExceptionHandlingIfAuthorized(parameter As Object) As Task
            ' The command parameter must be a CustomColumn or Nothing; any other type makes CType
            ' throw, and that exception is raised inside the exception-handling wrapper.
            Await _uscData.EditSelectedRowCustomColumn(CType(parameter, CustomColumn))
        End Function

    End Class

    Partial Private Class EditSelectedEventsTypeCommandInner
        Inherits EditCommand

        Public Sub New(uscData As UscData)
            MyBase.New(uscData)
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' The same rule as the other edit commands: edit permission plus a selected group row
            ' or event item.
            If Not MyBase.CanExecute(parameter) Then Return False
            If _dataGrid.Selection.SelectedRows.OfType(Of DataGridGroupRow).Any Then Return True
            If _dataGrid.SelectedItems.OfType(Of ValvobexLogEventViewModel).Any Then Return True
            Return False
        End Function

    End Class

End Class
End Namespace
