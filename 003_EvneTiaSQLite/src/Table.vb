' Base for a SQLite-backed table whose layout comes from a schema definition that each subclass
' supplies once. The public Update opens a connection and a transaction. It then calls the Friend
' Update, which replaces every stored row with the rows of a DataTable. After the commit it raises
' OnChange. QueryDataTable reads the table back, passing along its first key column.
Imports System.Threading.Tasks
Imports System.Data.SQLite

Public MustInherit Class Table

    ''' <summary>
    ''' Holds the schema after first use, so TableSchemaInner runs only once per instance.
    ''' </summary>
    Private _tableSchema As TableSchemaDefinition
    Public ReadOnly Property TableSchema As TableSchemaDefinition
        Get
            If _tableSchema Is Nothing Then _tableSchema = TableSchemaInner
            Return _tableSchema
        End Get
    End Property
    Protected MustOverride ReadOnly Property TableSchemaInner As TableSchemaDefinition

    Friend Sub New()
    End Sub

    Public Class TableSchemaDefinition

        Public ReadOnly Property TableName As String
        Public ReadOnly Property Columns As Dictionary(Of String, DbType)
        Public ReadOnly Property PrimaryKey As IEnumerable(Of String)
        Public ReadOnly Property AutoIncrementColumns As IEnumerable(Of String)

        Public ReadOnly Property ColumnNames As List(Of String)
            Get
                Return Columns.Keys.ToList
            End Get
        End Property

        ''' <summary>
        ''' An autoIncrementColumns value of Nothing is stored as an empty list, so readers can
        ''' enumerate it without a null check.
        ''' </summary>
        Public Sub New(tableName As String, columns As Dictionary(Of String, DbType), primaryKey As IEnumerable(Of String), Optional autoIncrementColumns As IEnumerable(Of String) = Nothing)
            Me._TableName = tableName
            Me._Columns = columns
            Me._PrimaryKey = primaryKey
            If autoIncrementColumns IsNot Nothing Then
                Me._AutoIncrementColumns = autoIncrementColumns
            Else
                Me._AutoIncrementColumns = New List(Of String)
            End If
        End Sub

    End Class

    Public Async Function QueryDataTable() As Task(Of DataTable)
        ' FirstOrDefault passes Nothing when the schema has no primary key column.
        Return Await Database.QueryDataTableAsync(Me.TableSchema.TableName, Me.TableSchema.PrimaryKey.FirstOrDefault)
    End Function

    ''' <summary>
    ''' If the inner Update throws, Commit is skipped and the Using block disposes the transaction
    ''' uncommitted. OnChange fires only after a successful commit.
    ''' </summary>
    Public Async Function Update(dataTable As DataTable) As Task
        Using DbConnection = Await Database.OpenSQLiteConnectionAsync
            Using transaction = DbConnection.BeginTransaction
                Await Update(dataTable, transaction)
                transaction.Commit()
            End Using
        End Using
        RaiseOnChange()
    End Function

    ''' <summary>
    ''' Deletes every row and then inserts each DataTable row, so an empty DataTable leaves the
    ''' table empty. The caller owns the transaction and must commit it.
    ''' </summary>
    Friend Async Function Update(dataTable As DataTable, transaction As SQLiteTransaction) As Task
        Using cmd = New SQLiteCommand($"DELETE FROM {Me.TableSchema.TableName};", transaction.Connection, transaction)
            cmd.ExecuteNonQuery()
        End Using

        ' For Supervisors this gives
        ' "ID,Name,Address,City,PostalCode,Telephone,Email,Company,Other", with insertVals set to
        ' "@ID,@Name,…,@Other".
        Dim insertCols = String.Join(",", Me.TableSchema.ColumnNames)
        Dim insertVals = String.Join(",", Me.TableSchema.ColumnNames.Select(Function(n) $"@{n}"))

        Using InsertCmd = New SQLiteCommand($"INSERT INTO {Me.TableSchema.TableName}({insertCols}) VALUES ({insertVals});", transaction.Connection, transaction)
            For Each kvp In Me.TableSchema.Columns
                ' Each parameter is typed with the DbType taken from the schema.
                InsertCmd.Parameters.Add($"@{kvp.Key}", kvp.Value)
            Next

            ' One prepared command is reused for every row, with only the parameter values
            ' changing. The DataTable must contain every schema column by name.
            For Each row As DataRow In dataTable.Rows.OfType(Of DataRow)
                For Each colName In Me.TableSchema.Columns.Select(Function(kvp) kvp.Key)
                    InsertCmd.Parameters($"@{colName}").Value = row(colName)
                Next
                Await InsertCmd.ExecuteNonQueryAsync
            Next
        End Using
    End Function

#Region "OnChange"

    Public Event OnChange As EventHandler

    Protected Sub RaiseOnChange()
        ' The sender is Nothing, so handlers cannot tell which table raised the event from that
        ' argument.
        RaiseEvent OnChange(Nothing, EventArgs.Empty)
    End Sub

#End Region

End Class
