' Stores and loads ImportHistoryEntry records in a SQLite table named ImportHistory by filling in
' the hooks of the generic ItemTable base class. TableSchemaInner declares the three columns and
' uses ID as the key. GetItemValue supplies one value per column name when the base class writes
' rows. ReadItems walks a data reader and rebuilds entries. The list of imported files is stored
' as a single JSON string and parsed back on read. Column names appear both as Schema constants
' and as literals in the other members, so renaming a column means changing every place it
' appears.
Imports Newtonsoft.Json

Public Class ImportHistory
    Inherits EvneTia.SQLite.ItemTable(Of ImportHistoryEntry)

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Return New Table.TableSchemaDefinition(
                "ImportHistory",
                New Dictionary(Of String, DbType) From {
                    {"ID", DbType.Int64},
                    {"Timestamp", DbType.DateTime},
                    {"FilesJson", DbType.String}
                },
                Schema.PRIMARY_KEY,
                Schema.PRIMARY_KEY
            )
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As ImportHistoryEntry) As Object
        Select Case columnName
            Case "ID"
                Return item.ID
            Case "Timestamp"
                Return item.Timestamp
            Case "FilesJson"
                ' The whole file list goes into one text column as JSON. ReadItems parses it back
                ' as List(Of ImportedFileInfo), so the type of ImportedFiles must stay compatible
                ' with that shape for a round trip to work.
                Return JsonConvert.SerializeObject(item.ImportedFiles)
            Case Else
                ' Any name outside the three declared columns throws. The cases here must
                ' therefore match the dictionary in TableSchemaInner exactly.
                Throw New ArgumentException($"column {columnName} not in table {"ImportHistory"}")
        End Select
    End Function

    Public Class Schema
        Public Const TABLE_NAME As String = "ImportHistory"

        Public Const ID_COLUMN_NAME As String = "ID"
        Public Const TIMESTAMP_COLUMN_NAME As String = "Timestamp"
        Public Const FILES_JSON_COLUMN_NAME As String = "FilesJson"

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                ' A new array is built on every access, so callers cannot change the shared column
                ' list.
                Return {
                    ID_COLUMN_NAME,
                    TIMESTAMP_COLUMN_NAME,
                    FILES_JSON_COLUMN_NAME
                }
            End Get
        End Property

        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {
                    ID_COLUMN_NAME
                }
            End Get
        End Property
    End Class

    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of ImportHistoryEntry))
        Dim result As New List(Of ImportHistoryEntry)
        ' Rows are read until the reader is exhausted, so an empty result set returns an empty
        ' list rather than Nothing.
        Do While Await reader.ReadAsync
            Dim id = CLng(reader("ID"))
            Dim timestamp = CDate(reader("Timestamp"))
            ' JsonConvert restores the file list that GetItemValue serialized into FilesJson.
            Dim files As List(Of ImportedFileInfo) = JsonConvert.DeserializeObject(Of List(Of ImportedFileInfo))(CStr(If(reader("FilesJson"), String.Empty)))

            result.Add(New ImportHistoryEntry(id, timestamp, files))
        Loop

        Return result
    End Function
End Class
