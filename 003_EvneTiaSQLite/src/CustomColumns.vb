''' <summary>
''' The custom columns added to log events, keyed by name. An event keeps its value of each custom
''' column in its Metadata under the column's name.
''' </summary>
Public Class CustomColumns
    Inherits ItemTable(Of CustomColumn)

    ''' <summary>
    ''' Name is the primary key. Nothing in the last argument means the table has no auto-increment
    ''' column, so an item's name must be set before it is stored.
    ''' </summary>
    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Return New Table.TableSchemaDefinition(Schema.TABLE_NAME, New Dictionary(Of String, DbType) From {{Schema.NAME_COLUMN_NAME, DbType.String},
                                                                                                            {Schema.TYPE_COLUMN_NAME, DbType.Int32}},
                                                   Schema.PRIMARY_KEY, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Only Name and Type exist. Any other column name throws.
    ''' </summary>
    Protected Overrides Function GetItemValue(columnName As String, item As CustomColumn) As Object
        Select Case columnName
            Case Schema.NAME_COLUMN_NAME
                Return item.Name
            Case Schema.TYPE_COLUMN_NAME
                ' The type is stored as its enum number.
                Return CInt(item.Type)
            Case Else
                ' An unknown column name fails here instead of being stored as NULL.
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

    Public Class Schema

        Public Const TABLE_NAME As String = "CustomColumns"

        Public Const NAME_COLUMN_NAME As String = "Name"
        Public Const TYPE_COLUMN_NAME As String = "Type"

        ''' <summary>
        ''' A fresh one-element array on each read, holding Name, which keeps custom column names
        ''' unique.
        ''' </summary>
        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {NAME_COLUMN_NAME}
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One CustomColumn per row. An empty table gives an empty list.
    ''' </summary>
    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of CustomColumn))
        Dim columns As New List(Of CustomColumn)
        Do While Await reader.ReadAsync
            Dim name As String = reader(Schema.NAME_COLUMN_NAME)
            ' The stored integer becomes the enum by conversion. A number with no named member is
            ' still accepted as that enum value.
            Dim type As CustomColumn.CustomColumnType = CInt(reader(Schema.TYPE_COLUMN_NAME))
            columns.Add(New CustomColumn(name, type))
        Loop
        Return columns
    End Function
End Class
