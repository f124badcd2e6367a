' Represents one node of a remote log listing as a tree whose tri-state check box stays consistent
' in both directions. Setting IsChecked to True or False pushes the value down to every child,
' while the parent handles each child's PropertyChanged and recomputes its own state from all
' children. Two flags break the loop: one mutes the parent's listener while it pushes down, the
' other stops a recomputed value from being pushed back down.
Imports System.ComponentModel
Imports EvneTia
Namespace FTP
Public Class ValvobexLogFtpEntry
    Implements INotifyPropertyChanged
    Public ReadOnly Property Entries As New List(Of ValvobexLogFtpEntry)
    Public ReadOnly Property FileName As String
    Public ReadOnly Property MachineName As String
    Public ReadOnly Property MachineID As String
    Public ReadOnly Property LogDate As DateTime?
    Public ReadOnly Property FullPath As String
    Public ReadOnly Property FileSize As Long
    Public ReadOnly Property FileDate As DateTime
    Public ReadOnly Property IsFolder As Boolean
    ''' <summary>
    ''' Nothing is the indeterminate state for partly checked children; it is never pushed down to
    ''' children.
    ''' </summary>
    Dim _isChecked As Boolean? = False
    Public Property IsChecked As Boolean?
        Get
            Return _isChecked
        End Get
        Set(value As Boolean?)
            _isChecked = value
            If value.HasValue AndAlso Not _suspendSetChildEntriesChecked Then
                Try
                    ' We check box of child entries if not already changing the value.
                    ' However, we want to suspend the PropertyChanged events raised by the children
                    _suspendPropertyChangedListener = True
                    For Each entry In Entries
                        entry.IsChecked = value
                    Next
                Finally
                    _suspendPropertyChangedListener = False
                End Try
            End If
            RaisePropertyChanged()
        End Set
    End Property

    Dim _suspendPropertyChangedListener As Boolean = False
    Dim _suspendSetChildEntriesChecked As Boolean = False
    ''' <summary>
    ''' Runs on the parent when a child's IsChecked changes: True when every child is True, False
    ''' when every child is False, otherwise Nothing.
    ''' </summary>
    Private Sub FtpSubEntry_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If _suspendPropertyChangedListener Then Return
        If e.PropertyName = NameOf(IsChecked) Then
            Try
                ' We set the checked status from the children's checked status
                ' However, we want to suspend the IsChecked property changed from being reevaluated
                _suspendSetChildEntriesChecked = True
                If Entries.All(Function(entry) If(entry.IsChecked, False)) Then
                    IsChecked = True
                    Return
                End If
                ' A child that is Nothing maps to True here, so it blocks both the all-True and
                ' the all-False case; for example, children True and Nothing give the parent
                ' Nothing.
                If Entries.All(Function(entry) Not If(entry.IsChecked, True)) Then
                    IsChecked = False
                    Return
                End If
                IsChecked = Nothing
            Finally
                _suspendSetChildEntriesChecked = False
            End Try
        End If
    End Sub
    Public ReadOnly Property Group As String
        Get
            If FileName.ToLower().EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower()) Then Return My.Resources.Resources.Waypoints
            If IsRecent Then
                Return My.Resources.Resources.RecentFiles
            End If
            Return My.Resources.Resources.ArchiveGroupLabel
        End Get
    End Property
    Public ReadOnly Property GroupDisplayIndex As Integer
        Get
            ' Orders groups for display as recent files 0, waypoints 1, archive 2; the
            ' case-insensitive waypoint suffix test wins over recency.
            If FileName.ToLower().EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower()) Then Return 1
            If IsRecent Then Return 0
            Return 2
        End Get
    End Property
    Public ReadOnly Property IsRecent As Boolean
        Get
            ' Uses the date parsed from the file name, else the file date, and counts either
            ' direction: a log dated 20 days ago or ahead is recent, one 21 days ago is not.
            Return Math.Abs((If(LogDate, FileDate) - DateTime.Now).TotalDays) < 21
        End Get
    End Property
    Sub New(fileName As String, fullPath As String, fileSize As Long, fileDate As DateTime, isFolder As Boolean, entries As List(Of ValvobexLogFtpEntry))
        _FileName = fileName
        ' When the name cannot be parsed, the machine fields and LogDate stay Nothing.
        Dim logInfo As EvneTia.ValvobexLogFileInfo = EvneTia.ValvobexLogFileInfo.FromFileName(fileName)
        If logInfo IsNot Nothing Then
            _machineName = logInfo.Machine.Name
            _machineID = logInfo.Machine.ID
            _logDate = logInfo.Date
        End If

        _FullPath = fullPath
        _FileSize = fileSize
        _FileDate = fileDate
        _IsFolder = isFolder
        ' The given list replaces the property's initial empty list and must not be Nothing, since
        ' it is enumerated to subscribe to each child.
        _Entries = entries
        For Each subEntry In entries
            AddHandler subEntry.PropertyChanged, AddressOf FtpSubEntry_PropertyChanged
        Next
    End Sub

    Protected Sub RaisePropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
