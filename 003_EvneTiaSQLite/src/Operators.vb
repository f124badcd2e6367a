''' <summary>
''' Stores operators as rows holding a name plus optional contractor and supervisor IDs, with the
''' name as the key. On write, GetItemValue flattens each Operator's linked contractor and
''' supervisor to their IDs. On read, the full contractor and supervisor lists are first loaded from
''' the database, and each row's IDs are matched against them. Reading operators therefore depends
''' on the Contractors and Supervisors tables being queryable. OperatorsProfiles is a ListProfiles
''' variant that only supplies its own table name.
''' </summary>
Public Class Operators
    Inherits ItemTable(Of [Operator])

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Return New Table.TableSchemaDefinition("Operators", New Dictionary(Of String, DbType) From {{Schema.NAME_COLUMN_NAME, DbType.String},
                                                                                                         {Schema.SUPERVISOR_ID_COLUMN_NAME, DbType.Int32},
                                                                                                         {Schema.CONTRACTOR_ID_COLUMN_NAME, DbType.Int32}},
                                                   Schema.PRIMARY_KEY, Nothing)
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As [Operator]) As Object
        Select Case columnName
            Case Schema.NAME_COLUMN_NAME
                Return item.Name
            Case Schema.CONTRACTOR_ID_COLUMN_NAME
                ' The null-conditional access gives Nothing when the operator has no contractor,
                ' so an empty value is written instead of an exception being thrown. The
                ' supervisor case below works the same way.
                Return item.Contractor?.ID
            Case Schema.SUPERVISOR_ID_COLUMN_NAME
                Return item.Supervisor?.ID
            Case Else
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

    Public Class Schema

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {NAME_COLUMN_NAME, CONTRACTOR_ID_COLUMN_NAME, SUPERVISOR_ID_COLUMN_NAME}
            End Get
        End Property

        Public Const TABLE_NAME As String = "Operators"

        Public Const NAME_COLUMN_NAME As String = "Name"

        Public Const CONTRACTOR_ID_COLUMN_NAME As String = "ContractorID"
        Public Const SUPERVISOR_ID_COLUMN_NAME As String = "SupervisorID"

        ''' <summary>
        ''' The key is the name alone, and this list is what the schema definition above receives as
        ''' its third argument.
        ''' </summary>
        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {NAME_COLUMN_NAME}
            End Get
        End Property

    End Class

    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of [Operator]))
        ' Both lookup lists are loaded once before the loop, so each row is matched in memory
        ' rather than through a query per row.
        Dim contractorList As List(Of Contractor) = Await Database.Contractors.Query
        Dim supervisorList As List(Of Supervisor) = Await Database.Supervisors.Query
        Dim operatorList As New List(Of [Operator])
        Do While Await reader.ReadAsync
            Dim name As String = reader(Schema.NAME_COLUMN_NAME)
            ' IDs are read into nullable Longs with Nothing as the fallback. When no ID is
            ' present, HasValue is false and no match is attempted.
            Dim contractorID As Long? = reader.ItemNoDbNull(Schema.CONTRACTOR_ID_COLUMN_NAME, Nothing)
            Dim supervisorID As Long? = reader.ItemNoDbNull(Schema.SUPERVISOR_ID_COLUMN_NAME, Nothing)
            Dim matchedContractor As Contractor = Nothing
            Dim matchedSupervisor As Supervisor = Nothing
            If contractorID.HasValue Then
                ' An ID with no matching contractor also yields Nothing. For example, a row with
                ' ContractorID 7, when no contractor has ID 7, produces an Operator whose
                ' Contractor is Nothing, and writing that Operator back would store an empty ID.
                matchedContractor = contractorList.FirstOrDefault(Function(c) c.ID = contractorID.Value)
            End If
            If supervisorID.HasValue Then
                matchedSupervisor = supervisorList.FirstOrDefault(Function(s) s.ID = supervisorID.Value)
            End If
            operatorList.Add(New [Operator](name, matchedContractor, matchedSupervisor))
        Loop
        Return operatorList
    End Function
End Class

''' <summary>
''' Profile table for operators; it differs from ListProfiles only in the table name it reports.
''' </summary>
Public Class OperatorsProfiles
    Inherits ListProfiles

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "OperatorsProfiles"
        End Get
    End Property
End Class
