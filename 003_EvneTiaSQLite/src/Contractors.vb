''' <summary>
''' Maps the Contractors table to Contractor objects. Operators and machines refer to a contractor
''' by its ID. Unlike supervisors, contractors have no Company column.
''' </summary>
Public Class Contractors
    Inherits ItemTable(Of Contractor)

    ''' <summary>
    ''' ID is both the primary key and the auto-increment column.
    ''' </summary>
    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            ' Same layout as Clients but with no Company column. GetItemValue and ReadItems must
            ' list exactly these eight names, or a write throws ArgumentException.
            Dim columns As New Dictionary(Of String, DbType)
            columns.Add(Schema.ID_COLUMN_NAME, DbType.Int32)
            columns.Add(Schema.NAME_COLUMN_NAME, DbType.String)
            columns.Add(Schema.ADDRESS_COLUMN_NAME, DbType.String)
            columns.Add(Schema.CITY_COLUMN_NAME, DbType.String)
            columns.Add(Schema.POSTAL_CODE_COLUMN_NAME, DbType.String)
            columns.Add(Schema.TELEPHONE_COLUMN_NAME, DbType.String)
            columns.Add(Schema.EMAIL_COLUMN_NAME, DbType.String)
            columns.Add(Schema.OTHER_COLUMN_NAME, DbType.String)
            ' Passing PRIMARY_KEY twice makes ID both the key and the auto-increment column.
            ' Operators and machines store this ID to refer to a contractor.
            Return New Table.TableSchemaDefinition(Schema.TABLE_NAME, columns, Schema.PRIMARY_KEY, Schema.PRIMARY_KEY)
        End Get
    End Property

    ''' <summary>
    ''' Maps a column name to the Contractor's value for that column. A Case for Company would never
    ''' be reached, because the schema declares no such column.
    ''' </summary>
    Protected Overrides Function GetItemValue(columnName As String, item As Contractor) As Object
        Select Case columnName
            Case Schema.ID_COLUMN_NAME
                Return item.ID
            Case Schema.NAME_COLUMN_NAME
                Return item.Name
            Case Schema.ADDRESS_COLUMN_NAME
                Return item.Address
            Case Schema.CITY_COLUMN_NAME
                Return item.City
            Case Schema.POSTAL_CODE_COLUMN_NAME
                Return item.PostalCode
            Case Schema.TELEPHONE_COLUMN_NAME
                Return item.Telephone
            Case Schema.EMAIL_COLUMN_NAME
                Return item.Email
            Case Schema.OTHER_COLUMN_NAME
                Return item.Other
            Case Else
                ' Any name outside the eight declared columns throws, naming both the column and
                ' the table.
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

    ''' <summary>
    ''' These are the literal column names used in the SQL. Changing one renames the column the code
    ''' expects in an existing database.
    ''' </summary>
    Public Class Schema
        Public Const TABLE_NAME As String = "Contractors"
        Public Const ID_COLUMN_NAME As String = "ID"
        Public Const NAME_COLUMN_NAME As String = "Name"
        Public Const ADDRESS_COLUMN_NAME As String = "Address"
        Public Const CITY_COLUMN_NAME As String = "City"
        Public Const POSTAL_CODE_COLUMN_NAME As String = "PostalCode"
        Public Const TELEPHONE_COLUMN_NAME As String = "Telephone"
        Public Const EMAIL_COLUMN_NAME As String = "Email"
        Public Const OTHER_COLUMN_NAME As String = "Other"

        ''' <summary>
        ''' Recomputed on every read as a one-element array, because Visual Basic allows no array
        ''' Const.
        ''' </summary>
        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {ID_COLUMN_NAME}
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds one Contractor per row until ReadAsync returns False. An empty table gives an empty
    ''' list.
    ''' </summary>
    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of Contractor))
        Dim result As New List(Of Contractor)
        Do While Await reader.ReadAsync
            ' The ID is read directly, with no ItemNoDbNull fallback, and converted from Object to
            ' Integer.
            Dim ID As Integer = reader(Schema.ID_COLUMN_NAME)
            Dim Name As String = reader.ItemNoDbNull(Schema.NAME_COLUMN_NAME, Nothing)
            Dim Address As String = reader.ItemNoDbNull(Schema.ADDRESS_COLUMN_NAME, Nothing)
            Dim City As String = reader.ItemNoDbNull(Schema.CITY_COLUMN_NAME, Nothing)
            Dim PostalCode As String = reader.ItemNoDbNull(Schema.POSTAL_CODE_COLUMN_NAME, Nothing)
            Dim Telephone As String = reader.ItemNoDbNull(Schema.TELEPHONE_COLUMN_NAME, Nothing)
            Dim Email As String = reader.ItemNoDbNull(Schema.EMAIL_COLUMN_NAME, Nothing)
            Dim Other As String = reader.ItemNoDbNull(Schema.OTHER_COLUMN_NAME, Nothing)
            ' The arguments are in the Contractor constructor's order, with Other last, matching
            ' the absence of Company.
            result.Add(New Contractor(ID, Name, Address, City, PostalCode, Telephone, Email, Other))
        Loop
        Return result
    End Function

End Class
