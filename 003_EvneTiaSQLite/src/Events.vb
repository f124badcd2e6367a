' Maps Event objects to and from the Events table through the ItemTable base. TableSchemaInner
' declares the columns with Name as primary key, GetItemValue supplies one column value per item
' when writing, and ReadItems rebuilds events from reader rows. An event's supervisor is stored
' only as an ID, so reading loads the supervisor list first and resolves each row's ID against it.
Imports System.Data.Common
Imports System.Data.SQLite

Public Class Events
	Inherits ItemTable(Of [Event])

	Public Class Schema
		Public Const TABLE_NAME As String = "Events"
		Public Const NAME_COLUMN_NAME As String = "Name"
		Public Const IS_PAID_COLUMN_NAME As String = "IsPaid"
		Public Const IS_FLAGGED_COLUMN_NAME As String = "IsFlagged"
		Public Const SUPERVISOR_ID_COLUMN_NAME As String = "SupervisorID"
		Public Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
			Get
				Return {NAME_COLUMN_NAME, IS_PAID_COLUMN_NAME, IS_FLAGGED_COLUMN_NAME, SUPERVISOR_ID_COLUMN_NAME}
			End Get
		End Property
		Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
			Get
				Return {NAME_COLUMN_NAME}
			End Get
		End Property
	End Class

	Protected Overrides ReadOnly Property TableSchemaInner As TableSchemaDefinition
		Get
			Return New TableSchemaDefinition("Events",
				New Dictionary(Of String, DbType) From {
					{"Name", DbType.String},
					{"IsPaid", DbType.Boolean},
					{"IsFlagged", DbType.Boolean},
					{"SupervisorID", DbType.Int32}
				},
				Schema.PRIMARY_KEY,
				Nothing
			)
		End Get
	End Property

	Protected Overrides Function GetItemValue(columnName As String, item As [Event]) As Object
		Select Case columnName
			Case "Name"
				Return item.Name
			Case "IsPaid"
				Return item.IsPaid
			Case "IsFlagged"
				Return item.IsFlagged
			Case "SupervisorID"
				' With no supervisor the null-conditional yields Nothing, so the row is written
				' without a supervisor ID.
				Return item.Supervisor?.ID
			Case Else
				Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
		End Select
	End Function

	Protected Overrides Async Function ReadItems(reader As DbDataReader) As Task(Of List(Of [Event]))
		' Loaded once per read rather than once per row; each row then does a linear search of
		' this list.
		Dim supervisorList As List(Of Supervisor) = Await Database.Supervisors.Query()
		Dim eventList As New List(Of [Event])
		Do While Await reader.ReadAsync
			Dim name As String = reader.Item(Schema.NAME_COLUMN_NAME)
			' Read into a nullable so an absent IsPaid stays unset, while IsFlagged below falls
			' back to False.
			Dim isPaid? As Boolean = reader.ItemNoDbNull(Schema.IS_PAID_COLUMN_NAME, Nothing)
			Dim isFlagged As Boolean = reader.ItemNoDbNull(Schema.IS_FLAGGED_COLUMN_NAME, False)
			Dim supervisorID? As Long = reader.ItemNoDbNull(Schema.SUPERVISOR_ID_COLUMN_NAME, Nothing)
			Dim eventSupervisor As Supervisor = Nothing
			If supervisorID.HasValue Then
				' An ID with no matching supervisor leaves eventSupervisor as Nothing instead of
				' failing the read.
				eventSupervisor = supervisorList.FirstOrDefault(Function(s) s.ID = supervisorID.Value)
			End If
			eventList.Add(New [Event](name, isPaid, isFlagged, eventSupervisor))
		Loop
		Return eventList
	End Function
End Class
