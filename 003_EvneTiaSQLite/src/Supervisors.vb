' Maps supervisor records onto a nine-column "Supervisors" table whose ID column is an Int32 key
' and whose other columns are strings. The Schema constants name every column, and the rest of the
' class keys on those names. TableSchemaInner turns them into the column-type definition that the
' base Table uses to build SQL. GetItemValue pulls one column's value out of a Supervisor by name.
' ReadItems goes the other way, rebuilding Supervisor objects from the rows of a data reader.
Imports System.Threading.Tasks

Public Class Supervisors
    Inherits ItemTable(Of Supervisor)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A new dictionary is built on every call, and the base TableSchema property keeps the first
    ''' one. The order in which columns are added here becomes the column order of the INSERT
    ''' statement in Table.Update. PRIMARY_KEY is passed both as the primary key and as the
    ''' auto-increment column list, so ID fills both roles.
    ''' </summary>
    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Dim columns As New Dictionary(Of String, DbType)
            columns.Add(Schema.ID_COLUMN_NAME, DbType.Int32)
            columns.Add(Schema.NAME_COLUMN_NAME, DbType.String)
            columns.Add(Schema.ADDRESS_COLUMN_NAME, DbType.String)
            columns.Add(Schema.CITY_COLUMN_NAME, DbType.String)
            columns.Add(Schema.POSTAL_CODE_COLUMN_NAME, DbType.String)
            columns.Add(Schema.TELEPHONE_COLUMN_NAME, DbType.String)
            columns.Add(Schema.EMAIL_COLUMN_NAME, DbType.String)
            columns.Add(Schema.COMPANY_COLUMN_NAME, DbType.String)
            columns.Add(Schema.OTHER_COLUMN_NAME, DbType.String)
            Return New Table.TableSchemaDefinition(Schema.TABLE_NAME, columns, Schema.PRIMARY_KEY, Schema.PRIMARY_KEY)
        End Get
    End Property

    ''' <summary>
    ''' Works by exact string match against the Schema constants. Any other name throws an
    ''' ArgumentException that names both the column and the table.
    ''' </summary>
    Protected Overrides Function GetItemValue(columnName As String, item As Supervisor) As Object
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
            Case Schema.COMPANY_COLUMN_NAME
                Return item.Company
            Case Schema.OTHER_COLUMN_NAME
                Return item.Other
            Case Else
                Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
        End Select
    End Function

    Public Class Schema
        Public Const TABLE_NAME As String = "Supervisors"
        Public Const ID_COLUMN_NAME As String = "ID"
        Public Const NAME_COLUMN_NAME As String = "Name"
        Public Const ADDRESS_COLUMN_NAME As String = "Address"
        Public Const CITY_COLUMN_NAME As String = "City"
        Public Const POSTAL_CODE_COLUMN_NAME As String = "PostalCode"
        Public Const TELEPHONE_COLUMN_NAME As String = "Telephone"
        Public Const EMAIL_COLUMN_NAME As String = "Email"
        Public Const COMPANY_COLUMN_NAME As String = "Company"
        Public Const OTHER_COLUMN_NAME As String = "Other"

        ''' <summary>
        ''' Returns a new array on each access, listing the columns in the same order as
        ''' TableSchemaInner.
        ''' </summary>
        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {ID_COLUMN_NAME, NAME_COLUMN_NAME, ADDRESS_COLUMN_NAME, CITY_COLUMN_NAME, POSTAL_CODE_COLUMN_NAME, TELEPHONE_COLUMN_NAME, EMAIL_COLUMN_NAME, COMPANY_COLUMN_NAME, OTHER_COLUMN_NAME}
            End Get
        End Property

        ''' <summary>
        ''' Has Friend scope, so it is visible only inside this assembly.
        ''' </summary>
        Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
            Get
                Return {ID_COLUMN_NAME}
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Loops until ReadAsync returns False, so a reader with no rows gives an empty list.
    ''' </summary>
    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of Supervisor))
        Dim result As New List(Of Supervisor)
        Do While Await reader.ReadAsync
            ' The reader columns are addressed by string literals that equal the Schema constant
            ' values, so renaming a constant means changing these lines as well. ID is converted
            ' straight to Integer, while each text column goes through ItemNoDbNull with Nothing
            ' as its second argument.
            Dim ID As Integer = reader("ID")
            Dim Name As String = reader.ItemNoDbNull("Name", Nothing)
            Dim Address As String = reader.ItemNoDbNull("Address", Nothing)
            Dim City As String = reader.ItemNoDbNull("City", Nothing)
            Dim PostalCode As String = reader.ItemNoDbNull("PostalCode", Nothing)
            Dim Telephone As String = reader.ItemNoDbNull("Telephone", Nothing)
            Dim Email As String = reader.ItemNoDbNull("Email", Nothing)
            Dim Company As String = reader.ItemNoDbNull("Company", Nothing)
            Dim Other As String = reader.ItemNoDbNull("Other", Nothing)
            Dim item As New Supervisor(ID, Name, Address, City, PostalCode, Telephone, Email, Company, Other)
            result.Add(item)
        Loop
        Return result
    End Function

End Class
