' A processing task that adds up, over the given machines, the count that
' Database.QueryValvobexLogLineWithGeometryCount returns for a date range. The machines and bounds
' are fixed at construction, and ExecuteProcessAsync stores the total in ResultCount.
Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Processing

Public Class GetGsflogLineCountTask
    Inherits ProcessingTask

    Public ReadOnly Property ResultCount As Integer
        Get
            Return _resultCount
        End Get
    End Property
    ''' <summary>
    ''' This stays 0 until ExecuteProcessAsync has run.
    ''' </summary>
    Private _resultCount As Integer

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.Resources.RequêteSurLesEntités
        End Get
    End Property

    Public Sub New(machines As List(Of LogMachine), lowerDate As Date, upperDate As Date, callerWindow As Window)
        MyBase.New(callerWindow)
        Me._machines = machines
        Me._lowerDate = lowerDate
        Me._upperDate = upperDate
    End Sub

    Private ReadOnly _machines As List(Of LogMachine)
    Private ReadOnly _lowerDate As Date
    Private ReadOnly _upperDate As Date

    ''' <summary>
    ''' No preconditions are checked, and the inputs are used as given.
    ''' </summary>
    Protected Overrides Sub Validate()
    End Sub

    Protected Overrides Function ExecuteProcessAsync() As Task
        ' The queries run one after another on the calling thread, so the returned Task is already
        ' complete. An empty machine list gives 0, and a total past Integer.MaxValue makes Sum
        ' throw OverflowException.
        _resultCount = _machines.Sum(Function(machine) Database.QueryValvobexLogLineWithGeometryCount(machine, _lowerDate, _upperDate))
        Return Task.CompletedTask
    End Function

    Protected Overrides Sub CleanUpAfterException()
    End Sub

End Class
