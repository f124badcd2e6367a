' Turns query rows into Worksite objects and matches each stored supervisor ID against the full
' supervisor list, which is loaded once before any row is read.
Partial Public Class Worksites

    Protected Async Overrides Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of Worksite))
        Dim supervisors = Await Database.Supervisors.Query
        Dim output As New List(Of Worksite)
        While Await reader.ReadAsync()
            Dim Name As String = reader(Schema.NAME_COLUMN_NAME)
            Dim Sector As String = reader.ItemNoDbNull(Schema.SECTOR_COLUMN_NAME)
            Dim SupervisorID As Long? = reader.ItemNoDbNull(Schema.SUPERVISOR_ID_COLUMN_NAME)
            Dim Supervisor As Supervisor = Nothing
            If SupervisorID IsNot Nothing Then
                ' An ID with no match leaves Supervisor as Nothing. For example, an ID of 7 when
                ' no supervisor has ID 7 gives this result.
                Supervisor = supervisors.FirstOrDefault(Function(s) s.ID = SupervisorID.Value)
            End If
            output.Add(New Worksite(Name, Sector, Supervisor))
        End While
        Return output
    End Function

End Class
