''' <summary>
''' Keeps an optional project start date in a one-column table. GetItemValue writes the date, and
''' ReadItems reads rows back as nullable dates, turning database nulls into Nothing. GetStartDate
''' runs the query and returns the first row's date.
''' </summary>
Public Class ProjectStartDate
    Inherits ItemTable(Of Date?)

    Protected Overrides ReadOnly Property TableSchemaInner As Table.TableSchemaDefinition
        Get
            Return New Table.TableSchemaDefinition("ProjectStartDate", New Dictionary(Of String, DbType) From {{Schema.START_DATE_COLUMN_NAME, DbType.DateTime}}, {}, Nothing)
        End Get
    End Property

    Protected Overrides Function GetItemValue(columnName As String, item As Date?) As Object
        ' The column name is ignored because the table has only the StartDate column, so any
        ' request returns the date itself.
        Return item
    End Function

    Public Class Schema

        Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
            Get
                Return {START_DATE_COLUMN_NAME}
            End Get
        End Property

        Public Const TABLE_NAME As String = "ProjectStartDate"

        Public Const START_DATE_COLUMN_NAME As String = "StartDate"

    End Class

    Public Overloads Async Function GetStartDate() As Task(Of Date?)
        Dim nullableStartDates As List(Of Date?) = Await Query()
        ' With no rows, FirstOrDefault returns Nothing, so a caller sees the same result for an
        ' empty table and a stored null. With several rows, only the first is returned.
        Return nullableStartDates.FirstOrDefault
    End Function

    Protected Overrides Async Function ReadItems(reader As Common.DbDataReader) As Task(Of List(Of Date?))
        Dim dates As New List(Of Date?)
        Do While Await reader.ReadAsync
            Dim value As Object = reader(Schema.START_DATE_COLUMN_NAME)
            ' DBNull is checked first because it cannot be converted to Date?, and such rows add
            ' Nothing.
            dates.Add(If(TypeOf value Is DBNull, Nothing, CType(value, Date?)))
        Loop
        Return dates
    End Function
End Class
