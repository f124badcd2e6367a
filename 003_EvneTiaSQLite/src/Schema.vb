' Describes the Worksites table to the ItemTable base: the table name, its three columns with
' their database types, and Name as the primary key. GetItemValue works the other way, turning a
' column name into the matching value of a Worksite, with the supervisor kept only as its ID.
Partial Public Class Worksites
    Inherits ItemTable(Of Worksite)

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            ' The supervisor is stored as a numeric ID and not as an object, so reading a row must
            ' look the supervisor up again.
            Dim columns As New Dictionary(Of String, DbType) From {
                {Schema.NAME_COLUMN_NAME, DbType.String},
                {Schema.SECTOR_COLUMN_NAME, DbType.String},
                {Schema.SUPERVISOR_ID_COLUMN_NAME, DbType.Int32}
            }
            Return New Table.TableSchemaDefinition(Schema.TABLE_NAME, columns, Schema.PRIMARY_KEY, Nothing)
        End Get
    End Property


    Public Class Schema

        Public Const TABLE_NAME As String = "Worksites"

        Public Const NAME_COLUMN_NAME As String = "Name"
        Public Const SECTOR_COLUMN_NAME As String = "Sector"
        Public Const SUPERVISOR_ID_COLUMN_NAME As String = "SupervisorID"

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {
                    NAME_COLUMN_NAME,
                    SECTOR_COLUMN_NAME,
                    SUPERVISOR_ID_COLUMN_NAME
                    }
            End Get
        End Property

        Public Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                ' The key is a single column, so no two worksites can share a Name.
                Return {NAME_COLUMN_NAME}
            End Get
        End Property
    End Class

    Protected Overrides Function GetItemValue(columnName As String, item As Worksite) As Object
        Select Case columnName
            Case Schema.NAME_COLUMN_NAME
                Return item.Name
            Case Schema.SECTOR_COLUMN_NAME
                Return item.Sector
            Case Schema.SUPERVISOR_ID_COLUMN_NAME
                ' A worksite with no supervisor gives Nothing here, not an error.
                Return item.Supervisor?.ID
            Case Else
                ' Any name outside the three schema columns is rejected.
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

End Class
