' Records one import run as a timestamp plus the files it brought in, and notifies bound listeners
' through INotifyPropertyChanged when either changes. The approved-week flag is computed from the
' file list on each read rather than stored, so the list setter raises a second change notice for
' it. Entries compare by ID alone.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class ImportHistoryEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Nothing when the entry is built through the constructor without an ID; Equals compares on
    ''' this value.
    ''' </summary>
    Public ReadOnly Property ID As Long?

    Public Property Timestamp As Date
        Get
            Return _timestamp
        End Get
        Set(value As Date)
            _timestamp = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property ImportedFiles As IReadOnlyList(Of ImportedFileInfo)
        Get
            Return _importedFiles
        End Get
        Set(value As IReadOnlyList(Of ImportedFileInfo))
            _importedFiles = value
            OnPropertyChanged()
            ' ContainsDataImportedInApprovedWeek is derived from this list, so bound views need
            ' this separate notice to refresh it.
            OnPropertyChanged(NameOf(ContainsDataImportedInApprovedWeek))
        End Set
    End Property
    ''' <summary>
    ''' True when at least one imported file went into an approved week; an empty list gives False.
    ''' </summary>
    Public ReadOnly Property ContainsDataImportedInApprovedWeek As Boolean
        Get
            Return ImportedFiles.Any(Function(f) f.ImportedIntoApprovedWeek)
        End Get
    End Property

    Private _timestamp As Date
    Private _importedFiles As IReadOnlyList(Of ImportedFileInfo)

    ''' <summary>
    ''' Both constructors write the backing fields directly, so no PropertyChanged is raised during
    ''' construction.
    ''' </summary>
    Public Sub New(id As Long, timestamp As Date, importedFiles As List(Of ImportedFileInfo))
        Me.ID = id
        Me._timestamp = timestamp
        Me._importedFiles = importedFiles
    End Sub

    Public Sub New(timestamp As Date, importedFiles As List(Of ImportedFileInfo))
        Me.ID = Nothing
        Me._timestamp = timestamp
        Me._importedFiles = importedFiles
    End Sub

    ''' <summary>
    ''' Timestamp and file list are ignored; only the IDs are compared.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf (obj) IsNot ImportHistoryEntry Then
            Return False
        End If
        Return CType(obj, ImportHistoryEntry).ID = ID
    End Function

    ''' <summary>
    ''' CallerMemberName supplies the calling property's name, so setters can call this without
    ''' arguments.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional callerMemberName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(callerMemberName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
