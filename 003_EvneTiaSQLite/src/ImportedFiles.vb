''' <summary>
''' Stores and loads ImportedFile records in a SQLite table named ImportedFiles with two columns:
''' FileName, which is the key, and FileSize. Like ImportHistory, it fills in the ItemTable hooks:
''' TableSchemaInner declares the layout, GetItemValue returns a column's value when rows are
''' written, and ReadItems turns reader rows back into objects. Its schema passes Nothing as the
''' last argument, where ImportHistory passes its key list again.
''' </summary>
Public Class ImportedFiles
    Inherits EvneTia.SQLite.ItemTable(Of ImportedFile)

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Return New Table.TableSchemaDefinition(
                "ImportedFiles",
                New Dictionary(Of String, DbType) From {
                    {"FileName", DbType.String},
                    {"FileSize", DbType.UInt64}
                },
                Schema.PRIMARY_KEY,
                Nothing
            )
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As ImportedFile) As Object
        Select Case columnName
            Case "FileName"
                Return item.FileName
            Case "FileSize"
                Return item.FileSize
            Case Else
                ' A column name missing from the schema dictionary throws, so new columns must be
                ' added both here and in TableSchemaInner.
                Throw New ArgumentException($"column {columnName} not in table {"ImportedFiles"}")
        End Select
    End Function

    Public Class Schema
        Public Const TABLE_NAME As String = "ImportedFiles"

        Public Const FILE_NAME_COLUMN_NAME As String = "FileName"
        Public Const FILE_SIZE_COLUMN_NAME As String = "FileSize"

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {
                    FILE_NAME_COLUMN_NAME,
                    FILE_SIZE_COLUMN_NAME
                }
            End Get
        End Property

        ''' <summary>
        ''' Only FileName forms the key, so two entries with the same file name but different sizes
        ''' map to the same key.
        ''' </summary>
        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {
                    FILE_NAME_COLUMN_NAME
                }
            End Get
        End Property
    End Class

    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of ImportedFile))
        Dim result As New List(Of ImportedFile)
        ' Rows are consumed in the order the reader returns them, and an empty result gives an
        ' empty list.
        Do While Await reader.ReadAsync
            Dim fileName = CStr(reader("FileName"))
            ' CLng turns the stored size into a Long before the ImportedFile is built.
            Dim fileSize = CLng(reader("FileSize"))

            result.Add(New ImportedFile(fileName, fileSize))
        Loop

        Return result
    End Function
End Class
