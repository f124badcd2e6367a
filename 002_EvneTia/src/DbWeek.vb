''' <summary>
''' A data structure which represent a single week for a <see cref="LogMachine"/>
''' </summary>
Public Class DbWeek
    ''' <summary>
    ''' The machine which this week details
    ''' </summary>
    Public ReadOnly Property Machine As LogMachine

    ''' <summary>
    ''' The year number
    ''' </summary>
    Public ReadOnly Property Year As Integer

    ''' <summary>
    ''' The week number
    ''' </summary>
    Public ReadOnly Property WeekNumber As Integer

    ''' <summary>
    ''' Determines if the relative week has been archived
    ''' </summary>
    Public Property IsArchived As Boolean

    ''' <summary>
    ''' The approbation flag for the current week
    ''' </summary>
    Public Property Approbation As DbWeekApprobation

    ''' <summary>
    ''' The user who approved the current week
    ''' </summary>
    Public Property ApprovedBy As String

    ''' <summary>
    ''' The justification for the current week
    ''' </summary>
    Public Property Comment As String

    ''' <summary>
    ''' Creates a new <see cref="DbWeek"/> instance
    ''' </summary>
    ''' <param name="machine">The machine which the current week relates to</param>
    ''' <param name="year">The week year</param>
    ''' <param name="weekNumber">The week number</param>
    ''' <param name="isArchived">Determines if the current week has been archived or not</param>
    ''' <param name="approbation">Determines the status of the week</param>
    ''' <param name="approvedBy">If approbation is different from Unapproved, determines the user who approved the week</param>
    ''' <param name="comment">The justification for the current week, if any</param>
    Public Sub New(ByVal machine As LogMachine, ByVal year As Integer, ByVal weekNumber As Integer, ByVal isArchived As Boolean, ByVal approbation As DbWeekApprobation, ByVal approvedBy As String, ByVal comment As String)
        ' Machine, year and week number are read-only and set only here; archive state,
        ' approbation, approver and comment can change later.
        Me._Machine = machine
        Me._Year = year
        ' Year and week number are stored as given, with no range check and no check against each
        ' other.
        Me._WeekNumber = weekNumber
        Me.IsArchived = isArchived
        Me.Approbation = approbation
        ' Stored regardless of the approbation value; nothing here ties an approver to a
        ' particular status.
        Me.ApprovedBy = approvedBy
        Me.Comment = comment
    End Sub
End Class
