' Maps rows of one SQLite table to items of type T, with derived classes supplying how rows are
' read and how column values are taken from an item. Each public method opens its own connection.
' Every write goes through a transaction that is committed before RaiseOnChange fires. The
' protected Add and Delete overloads build parameterized SQL from TableSchema and run inside the
' caller's transaction, so several steps can be committed together.
Imports System.Data.Common
Imports System.Data.SQLite

Public MustInherit Class ItemTable(Of T)
    Inherits Table
    Protected MustOverride Function ReadItems(reader As DbDataReader) As Task(Of List(Of T))
    Protected MustOverride Function GetItemValue(columnName As String, item As T) As Object

    Public Async Function Query() As Task(Of List(Of T))
        ' Reads the whole table in no particular order and leaves all row mapping to ReadItems.
        Using conn = Await Database.OpenSQLiteConnectionAsync(), cmd As New SQLiteCommand($"SELECT * FROM {TableSchema.TableName};", conn), reader = Await cmd.ExecuteReaderAsync()
            Return Await ReadItems(reader)
        End Using
    End Function

    Public Async Function Add(ByVal item As T) As Task
        Await Add({item}.ToList())
    End Function

    Public Async Function Add(ByVal items As List(Of T)) As Task
        ' If the inner Add throws, Commit and RaiseOnChange are both skipped.
        Using conn = Await Database.OpenSQLiteConnectionAsync(), transaction = conn.BeginTransaction()
            Await Add(items, transaction)
            transaction.Commit()
        End Using
        ' Listeners are notified only after the connection is disposed and the data is committed.
        RaiseOnChange()
    End Function

    Public Async Function Delete(ByVal items As List(Of T)) As Task
        Using conn = Await Database.OpenSQLiteConnectionAsync(), transaction = conn.BeginTransaction()
            Await Delete(items, transaction)
            transaction.Commit()
        End Using
        RaiseOnChange()
    End Function

    Public Async Function DeleteAllThenAdd(ByVal items As List(Of T)) As Task
        Using conn = Await Database.OpenSQLiteConnectionAsync(), transaction = conn.BeginTransaction()
            ' The delete and the inserts share one transaction, so the table is never committed
            ' empty between the two steps.
            Using cmd As New SQLiteCommand($"DELETE FROM {TableSchema.TableName};", transaction.Connection, transaction)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await Add(items, transaction)
            transaction.Commit()
        End Using
        RaiseOnChange()
    End Function

    Protected Overridable Async Function Add(ByVal items As List(Of T), ByVal transaction As SQLiteTransaction) As Task
        For Each item In items
            Dim autoIncrementColumnNames = New List(Of String)
            ' An auto-increment column whose value is Nothing is left out so the database assigns
            ' it; a boxed 0 is not Nothing and is still written.
            For Each columnName In TableSchema.AutoIncrementColumns
                If GetItemValue(columnName, item) Is Nothing Then
                    autoIncrementColumnNames.Add(columnName)
                End If
            Next
            Dim columns = TableSchema.Columns.Where(Function(kvp) Not autoIncrementColumnNames.Contains(kvp.Key)).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
            Dim columnNames = String.Join(",", columns.Keys)
            Dim columnParameters = String.Join(",", columns.Keys.Select(Function(n) "@" & n))
            ' Example: with auto-increment Id left Nothing and column Name, this gives "INSERT
            ' INTO t(Name) VALUES (@Name);". When every key is supplied, INSERT OR REPLACE
            ' overwrites any row with the same key.
            Dim query = If(autoIncrementColumnNames.Any(), $"INSERT INTO {TableSchema.TableName}({columnNames}) VALUES ({columnParameters});", $"INSERT OR REPLACE INTO {TableSchema.TableName}({columnNames}) VALUES ({columnParameters});")
            ' A new command is built for each item because the column list can differ between
            ' items.
            Using cmd As New SQLiteCommand(query, transaction.Connection, transaction)
                For Each keyValuePair In columns
                    cmd.Parameters.Add("@" & keyValuePair.Key, keyValuePair.Value)
                Next
                For Each columnName In columns.Keys
                    cmd.Parameters("@" & columnName).Value = GetItemValue(columnName, item)
                Next
                Await cmd.ExecuteNonQueryAsync()
            End Using
        Next
    End Function

    Protected Overridable Async Function Delete(ByVal items As List(Of T), ByVal transaction As SQLiteTransaction) As Task
        ' Example: with key (A,B) this gives "DELETE FROM t WHERE A=@A AND B=@B;". An item with no
        ' matching row deletes nothing and raises no error.
        Dim query = $"DELETE FROM {TableSchema.TableName} WHERE {String.Join(" AND ", TableSchema.PrimaryKey.Select(Function(c) c & "=@" & c))};"
        Using cmd As New SQLiteCommand(query, transaction.Connection, transaction)
            For Each columnName In TableSchema.PrimaryKey
                cmd.Parameters.Add("@" & columnName, TableSchema.Columns(columnName))
            Next

            For Each item In items
                For Each columnName In TableSchema.PrimaryKey
                    cmd.Parameters("@" & columnName).Value = GetItemValue(columnName, item)
                Next
                Await cmd.ExecuteNonQueryAsync()
            Next
        End Using
    End Function
End Class
