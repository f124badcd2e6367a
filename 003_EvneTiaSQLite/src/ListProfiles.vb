' Base for tables that store named lists of strings, with each subclass supplying only the table
' name. A ListProfile is kept as one row per (Profile, Item) pair: Add flattens each profile into
' rows, ReadItems groups rows back by profile, and Delete removes every row of a profile by name.
' Add and Delete are overridden to bind parameters directly, and GetItemValue throws, so writes go
' only through these overrides.
Imports System.Data.Common
Imports System.Data.SQLite

Public MustInherit Class ListProfiles
    Inherits ItemTable(Of ListProfile)

    Public MustOverride ReadOnly Property TableName As String

    Public Class Schema
		Public Const PROFILE_COLUMN_NAME As String = "Profile"
		Public Const ITEM_COLUMN_NAME As String = "Item"
		Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
			Get
				Return {PROFILE_COLUMN_NAME, ITEM_COLUMN_NAME}
			End Get
		End Property
		Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
			Get
				Return {PROFILE_COLUMN_NAME, ITEM_COLUMN_NAME}
			End Get
		End Property
	End Class

	Protected Overrides ReadOnly Property TableSchemaInner As TableSchemaDefinition
        Get
            ' TableName comes from the subclass, so one column layout serves every profile table.
            Return New TableSchemaDefinition(TableName,
                New Dictionary(Of String, DbType) From {
                    {"Profile", DbType.String},
                    {"Item", DbType.String}
                },
                Schema.PRIMARY_KEY,
                Nothing
            )
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As ListProfile) As Object
        Throw New NotSupportedException
    End Function

	Protected Overrides Async Function ReadItems(reader As DbDataReader) As Task(Of List(Of ListProfile))
		Dim profileList As New List(Of ListProfile)
		Dim lpItems As New Dictionary(Of String, List(Of String))
		Do While Await reader.ReadAsync
			Dim profile As String = reader.Item("Profile")
			Dim item As String = reader.Item("Item")
			' Example: rows (A,x), (B,y), (A,z) give profile A with [x, z] and profile B with [y].
			If Not lpItems.ContainsKey(profile) Then lpItems.Add(profile, New List(Of String))
            lpItems.Item(profile).Add(item)
        Loop
		For Each pair In lpItems
			profileList.Add(New ListProfile(pair.Key, pair.Value))
		Next
		Return profileList
	End Function

	Protected Overrides Async Function Add(items As List(Of ListProfile), transaction As SQLiteTransaction) As Task
		Dim cols As String = String.Join(",", TableSchema.ColumnNames)
		Dim params As String = String.Join(",", TableSchema.ColumnNames.Select(Function(n) "@" & n))
		Using cmd As New SQLiteCommand(
			$"INSERT INTO {TableSchema.TableName}({cols}) VALUES ({params});", transaction.Connection, transaction)
            ' Parameters are created once with each column's DbType, and only their values change
            ' per row, so one command serves every insert.
            For Each column In TableSchema.Columns
                cmd.Parameters.Add("@" & column.Key, column.Value)
            Next
            For Each item In items
                cmd.Parameters.Item("@Profile").Value = item.Name
                ' A profile with no values inserts nothing, and a repeated value within one
                ' profile collides with the (Profile, Item) primary key.
                For Each item2 In item.Values
                    cmd.Parameters.Item("@Item").Value = item2
                    Await cmd.ExecuteNonQueryAsync()
                Next
            Next
        End Using
    End Function

    Protected Overrides Async Function Delete(items As List(Of ListProfile),
                                               transaction As SQLiteTransaction) As Task
        Const IDENT As String = "Profile"
        ' Matches on Profile only, so every item row of each named profile is removed.
        Using cmd As New SQLiteCommand($"DELETE FROM {TableSchema.TableName} WHERE {IDENT}=@{IDENT};",
                    transaction.Connection, transaction)
            cmd.Parameters.Add("@" & IDENT, TableSchema.Columns.Item(IDENT))
            For Each item In items
                cmd.Parameters.Item("@Profile").Value = item.Name
                Await cmd.ExecuteNonQueryAsync()
            Next
        End Using
    End Function
End Class
