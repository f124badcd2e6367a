Imports EvneTia

Namespace Data
    ''' <summary>
    ''' One week of a machine in the tree: the log week and its stored approbation.
    ''' </summary>
    Public Class WeekViewModel
        Public ReadOnly Property LogWeek As LogWeek
        Public ReadOnly Property DbWeekViewModel As DbWeekViewModel

        Public ReadOnly Property Days As IEnumerable(Of Date)
            Get
                Return LogWeek.Days
            End Get
        End Property

        Public ReadOnly Property Label As String
            Get
                Return LogWeek.Label
            End Get
        End Property

        Public Sub New(logWeek As LogWeek, dbWeekViewModel As DbWeekViewModel)
            Me.LogWeek = logWeek
            Me.DbWeekViewModel = dbWeekViewModel
        End Sub
    End Class
End Namespace
