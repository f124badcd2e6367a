' Base node for tree view models, reporting IsExpanded, IsSelected and subclass properties through
' INotifyPropertyChanged. Selecting a node expands every node above it along the ParentNode chain.
Imports System.ComponentModel
Namespace TreeView
Public Class TreeViewItem
    Implements INotifyPropertyChanged
    Public Overridable ReadOnly Property IsInitiallyExpanded As Boolean = True

    ''' <summary>
    ''' Field initializers run in declaration order, so this reads IsInitiallyExpanded after its own
    ''' initializer has set it to True.
    ''' </summary>
    Private _isExpanded As Boolean = IsInitiallyExpanded
    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            _isExpanded = value
            ' Raised on every set, even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsExpanded"))
        End Set
    End Property
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Property IsSelected As Boolean

        Set(value As Boolean)
            ' Unlike IsExpanded, IsSelected raises PropertyChanged only on a real change.
            Dim somethingChanged = _isSelected <> value
            _isSelected = value
            If value Then
                ' Walking up and expanding each ancestor makes the selected node visible; it stops
                ' at the first node whose ParentNode is Nothing.
                Dim t As TreeViewItem = Me.ParentNode
                While t IsNot Nothing
                    t.IsExpanded = True
                    t = t.ParentNode
                End While
            End If
            If somethingChanged Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End If
        End Set
        Get
            Return _isSelected
        End Get
    End Property
    Private _isSelected As Boolean

    Public Property ParentNode As TreeViewItem

    ''' <summary>
    ''' Defaults to an empty list for leaf nodes; subclasses override it with their child nodes.
    ''' </summary>
    Public Overridable ReadOnly Property SubItems As IEnumerable(Of TreeViewItem) = New List(Of TreeViewItem)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
