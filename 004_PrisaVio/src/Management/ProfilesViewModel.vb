Imports System.ComponentModel
Imports EvneTia

Namespace Management
    ''' <summary>
    ''' One list profile of the profiles dialog, on its own copy of the values table. An added
    ''' IsChecked column says whether the profile holds a value: Values shows the unchecked rows and
    ''' ProfileValues the checked ones, so checking or unchecking a row moves it across.
    ''' </summary>
    Public Class ProfilesViewModel
        Implements INotifyPropertyChanged

        Private Const IS_CHECKED_COLUMN_NAME As String = "IsChecked"

        Private ReadOnly _primaryColumn As String
        Private _selectedValues As List(Of DataRowView)
        Private _selectedProfileValues As List(Of DataRowView)

        Public ReadOnly Property Name As String
        Public ReadOnly Property Values As DataView
        Public ReadOnly Property ProfileValues As DataView

        Public Property SelectedValues As List(Of DataRowView)
            Get
                Return _selectedValues
            End Get
            Set(value As List(Of DataRowView))
                _selectedValues = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedValues)))
            End Set
        End Property

        Public Property SelectedProfileValues As List(Of DataRowView)
            Get
                Return _selectedProfileValues
            End Get
            Set(value As List(Of DataRowView))
                _selectedProfileValues = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedProfileValues)))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' A stored profile: the rows whose primary column value it lists start checked. Listed
        ''' values that are no longer in the table are dropped.
        ''' </summary>
        Public Sub New(profile As ListProfile, table As DataTable, primaryColumn As String, owner As EditProfilesViewModel)
            Me.New(profile.Name, table, primaryColumn, owner)
            For Each row As DataRow In table.Rows
                row(IS_CHECKED_COLUMN_NAME) = profile.Values.Contains(row(primaryColumn).ToString)
            Next
        End Sub

        ''' <summary>
        ''' A new profile, holding no value yet.
        ''' </summary>
        Public Sub New(name As String, table As DataTable, primaryColumn As String, owner As EditProfilesViewModel)
            _Name = name
            _primaryColumn = primaryColumn
            table.Columns.Add(New DataColumn(IS_CHECKED_COLUMN_NAME, GetType(Boolean)) With {.DefaultValue = False})
            _Values = New DataView(table, $"{IS_CHECKED_COLUMN_NAME} = False", primaryColumn, DataViewRowState.CurrentRows)
            _ProfileValues = New DataView(table, $"{IS_CHECKED_COLUMN_NAME} = True", primaryColumn, DataViewRowState.CurrentRows)
        End Sub

        Public Function ToListProfile() As ListProfile
            Return New ListProfile(Name, ProfileValues.Cast(Of DataRowView).Select(Function(r) r(_primaryColumn).ToString).ToList)
        End Function

    End Class
End Namespace
