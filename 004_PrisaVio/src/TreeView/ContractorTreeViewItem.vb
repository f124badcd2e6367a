' Builds the view-model nodes of a three-level tree (contractor, supervisor, machine) and two
' one-way WPF value converters for its labels. Each parent node wraps its child list in an
' ICollectionView. The contractor view is filtered by SupervisorFilter, the supervisor view is
' sorted by a user setting, and the machine's week list is grouped into recent and older weeks. A
' machine node listens to its week view models and raises ApprobationRefreshNeeded when one of
' them reports an Approbation change. Whoever handles that event is left to set the node's own
' Approbation.
Imports System.ComponentModel
Imports System.Windows.Data
Imports EvneTia
Imports PrisaVio.Data
Namespace TreeView
''' <summary>
''' Labels a filter selection, so that a null selection (no filter) shows the Tous resource text
''' instead of an empty label.
''' </summary>
Public Class FilterLabelConverter
    Inherits SingletonMarkup(Of FilterLabelConverter)
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return My.Resources.Tous
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only; a binding that tries to write back through this converter gets
        ' NotSupportedException.
        Throw New NotSupportedException()
    End Function
End Class

Namespace Converters
Public Class SortTypeToLabelConverter
    Inherits SingletonMarkup(Of SortTypeToLabelConverter)
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Anything that is not a SortType, including Nothing, gets an empty label rather than an
        ' exception.
        If TypeOf value IsNot SortType Then
            Return ""
        Else
            Dim typedValue As SortType
            typedValue = CType(value, SortType)
            ' SortType values other than LastDate and Name leave the Select without returning and
            ' fall through to the empty string below.
            Select Case typedValue
                Case SortType.LastDate
                    Return My.Resources._Date
                Case SortType.Name
                    Return My.Resources.Name
            End Select
        End If
        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace

Public Class ContractorTreeViewItem
    Inherits TreeViewItem
    Public ReadOnly Property Contractor As Contractor
    Public ReadOnly Property Supervisors As List(Of SupervisorTreeViewItem)
    Public ReadOnly Property SupervisorsView As ICollectionView
    Private _supervisorFilter As Supervisor
    ''' <summary>
    ''' The setter refreshes SupervisorsView so that the filter lambda built in the constructor is
    ''' re-run against the new value at once.
    ''' </summary>
    Property SupervisorFilter As Supervisor
        Get
            Return _supervisorFilter
        End Get
        Set
            _supervisorFilter = value
            SupervisorsView.Refresh()
        End Set
    End Property
    Public Overrides ReadOnly Property SubItems As IEnumerable(Of TreeViewItem)
        Get
            ' Falls back to an empty list when the node was built with no supervisor list, so
            ' callers walking SubItems never get Nothing.
            Return If(Supervisors, New List(Of SupervisorTreeViewItem))
        End Get
    End Property

    Public Sub New(contractor As Contractor, supervisors As List(Of SupervisorTreeViewItem))
        Me.Contractor = contractor
        Me.Supervisors = supervisors
        _SupervisorsView = (New CollectionViewSource() With {.Source = supervisors}).View
        ' With no SupervisorFilter every item passes. Otherwise only items whose Supervisor is
        ' non-null and Equals the filter stay visible, so items with a Nothing supervisor are
        ' hidden whenever any filter is set.
        Me.SupervisorsView.Filter = Function(o) If(Me.SupervisorFilter IsNot Nothing, CType(o, SupervisorTreeViewItem).Supervisor IsNot Nothing AndAlso CType(o, SupervisorTreeViewItem).Supervisor?.Equals(Me.SupervisorFilter), True)
    End Sub
End Class


'''''''''''''''''''' Machine treeviewitem

Public Class MachineTreeViewItem
    Inherits TreeViewItem
    ''' <summary>
    ''' Groups weeks into Older and Recent by how far the week's end lies from the current time, in
    ''' either direction.
    ''' </summary>
    Public Class WeekGroupDescription
        Inherits PropertyGroupDescription
        Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As Globalization.CultureInfo) As Object
            Dim week = CType(item, WeekViewModel)
            ' Example: a week that ended 30 days ago gives 30 > 21, so Older; one that ended 10
            ' days ago is Recent. Because of Math.Abs, a week ending more than 21 days in the
            ' future is also Older.
            If Math.Abs((Date.Now - week.LogWeek.End).TotalDays) > 21 Then
                Return My.Resources.Older
            Else
                Return My.Resources.Recent
            End If
        End Function
    End Class

    Private _Machine As LogMachine
    Public ReadOnly Property Machine As LogMachine
        Get
            Return _Machine
        End Get
    End Property
    Private _WeekViewModels As List(Of WeekViewModel)
    Public ReadOnly Property WeekViewModels As List(Of WeekViewModel)
        Get
            Return _WeekViewModels
        End Get
    End Property

    Private _LastDayWithData As DateTime?
    Public ReadOnly Property LastDayWithData As DateTime?
        Get
            Return _LastDayWithData
        End Get
    End Property

    Private _collectionViewSource As CollectionViewSource
    Private _WeeksView As ICollectionView
    Public ReadOnly Property WeeksView As ICollectionView
        Get
            Return _WeeksView
        End Get
    End Property

    Public Sub New(machine As LogMachine, weekViewModels As List(Of WeekViewModel), lastDayWithData As DateTime?)
        _Machine = machine
        _WeekViewModels = weekViewModels
        _LastDayWithData = lastDayWithData
        ' Weeks without a DbWeekViewModel are skipped, so only weeks backed by one can trigger
        ' ApprobationRefreshNeeded.
        For Each dbWeek In weekViewModels.Select(Function(w) w.DbWeekViewModel).Where(Function(w) w IsNot Nothing)
            AddHandler dbWeek.PropertyChanged, AddressOf DbWeekViewModel_PropertyChanged
        Next
        _collectionViewSource = New CollectionViewSource
        _collectionViewSource.Source = weekViewModels
        _WeeksView = _collectionViewSource.View
        WeeksView.GroupDescriptions.Add(New WeekGroupDescription)
    End Sub

    ''' <summary>
    ''' Only an Approbation change is forwarded. The node does not recompute Approbation itself; it
    ''' signals handlers of ApprobationRefreshNeeded to set it.
    ''' </summary>
    Private Sub DbWeekViewModel_PropertyChanged(sender As Object, args As System.ComponentModel.PropertyChangedEventArgs)
        If args.PropertyName = "Approbation" Then
            RaiseEvent ApprobationRefreshNeeded(Me, EventArgs.Empty)
        End If
    End Sub

    Private _approbation As DbWeekApprobation?
    Property Approbation As DbWeekApprobation?
        Get
            Return _approbation
        End Get
        Set
            ' Raises PropertyChanged through the base TreeViewItem helper so bindings on this node
            ' update.
            _approbation = Value
            RaisePropertyChanged("Approbation")
        End Set
    End Property
    Public Event ApprobationRefreshNeeded As EventHandler

    ''' <summary>
    ''' Starts faded; something outside this class must clear it.
    ''' </summary>
    Private _isFaded As Boolean = True
    Public Property IsFaded As Boolean
        Get
            Return _isFaded
        End Get
        Set(value As Boolean)
            _isFaded = value
            RaisePropertyChanged("IsFaded")
        End Set
    End Property

End Class


'''''''''''''''''''' Supervisor treeviewitem
Public Class SupervisorTreeViewItem
    Inherits TreeViewItem

    Public ReadOnly Property Supervisor As Supervisor
    Public ReadOnly Property Machines As List(Of MachineTreeViewItem)
        Get
            Return _machines
        End Get
    End Property
    Public ReadOnly Property MachinesView As ICollectionView
    Public Overrides ReadOnly Property SubItems As IEnumerable(Of TreeViewItem)
        Get
            Return Machines
        End Get
    End Property
    Private ReadOnly _machines As List(Of MachineTreeViewItem)
    Public Sub RefreshMachinesViewSort()
        ' Rebuilds the sort from the current setting, so call it again after the setting changes.
        ' LastDate puts the most recent LastDayWithData first with Machine as tie-breaker; Name
        ' reverses that priority. Any other setting leaves the view unsorted, in list order.
        MachinesView.SortDescriptions.Clear()
        If My.Settings.MachineTreeViewSortType = SortType.LastDate Then
            MachinesView.SortDescriptions.Add(New SortDescription("LastDayWithData", ListSortDirection.Descending))
            MachinesView.SortDescriptions.Add(New SortDescription("Machine", ListSortDirection.Ascending))
        ElseIf My.Settings.MachineTreeViewSortType = SortType.Name Then
            MachinesView.SortDescriptions.Add(New SortDescription("Machine", ListSortDirection.Ascending))
            MachinesView.SortDescriptions.Add(New SortDescription("LastDayWithData", ListSortDirection.Descending))
        End If
    End Sub
    Public Sub New(supervisor As Supervisor, machines As List(Of MachineTreeViewItem))
        _machines = machines
        ' The view must exist before RefreshMachinesViewSort runs, since that method writes to
        ' MachinesView.SortDescriptions.
        _MachinesView = (New CollectionViewSource() With {.Source = _machines}).View
        RefreshMachinesViewSort()
        Me.Supervisor = supervisor
    End Sub
End Class
End Namespace
