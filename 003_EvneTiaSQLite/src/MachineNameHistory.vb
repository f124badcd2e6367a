''' <summary>
''' Maps machine renames to a two-column table of old and new names. The schema property declares
''' both columns as strings. GetItemValue supplies each column's value when an item is written, and
''' ReadItems rebuilds MachineRename objects from query rows. The nested Schema class holds the
''' column names that both directions share.
''' </summary>
Public Class MachineNameHistory
    Inherits ItemTable(Of MachineRename)

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            ' The third argument is an empty list, whereas Operators passes its PRIMARY_KEY in
            ' that position.
            Return New Table.TableSchemaDefinition("MachineNameHistory", New Dictionary(Of String, DbType) From {{Schema.OLD_NAME_COLUMN_NAME, DbType.String},
                                                                                                                  {Schema.NEW_NAME_COLUMN_NAME, DbType.String}},
                                                   {}, Nothing)
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As MachineRename) As Object
        Select Case columnName
            Case Schema.OLD_NAME_COLUMN_NAME
                Return item.OldName
            Case Schema.NEW_NAME_COLUMN_NAME
                Return item.NewName
            Case Else
                ' Any column other than the two declared ones is rejected, so a column added to
                ' the schema must also get a case here.
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

    Public Class Schema

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {OLD_NAME_COLUMN_NAME,
                            NEW_NAME_COLUMN_NAME}
            End Get
        End Property

        Public Const TABLE_NAME As String = "MachineNameHistory"

        Public Const OLD_NAME_COLUMN_NAME As String = "OldName"
        Public Const NEW_NAME_COLUMN_NAME As String = "NewName"

    End Class

    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of MachineRename))
        Dim renames As New List(Of MachineRename)
        ' Rows are read until the reader is exhausted, and each one becomes a MachineRename in
        ' reader order. An empty result yields an empty list.
        Do While Await reader.ReadAsync()
            Dim oldName As String = reader(Schema.OLD_NAME_COLUMN_NAME)
            Dim newName As String = reader(Schema.NEW_NAME_COLUMN_NAME)
            renames.Add(New MachineRename(oldName, newName))
        Loop
        Return renames
    End Function
End Class
