' Stores hidden machines as name and ID string pairs in the HiddenMachines table through the
' ItemTable base. The schema, GetItemValue and ReadItems all use the same two columns. The primary
' key spans both columns, so two machines count as duplicates only when both the name and the ID
' match.
Imports System.Data.Common
Imports System.Data.SQLite

Public Class HiddenMachines
	Inherits ItemTable(Of HiddenMachine)

	Public Class Schema
		Public Const TABLE_NAME As String = "HiddenMachines"
		Public Const MACHINE_NAME_COLUMN_NAME As String = "MachineName"
		Public Const MACHINE_ID_COLUMN_NAME As String = "MachineID"
		Friend Shared ReadOnly Property COLUMN_NAMES As IEnumerable(Of String)
			Get
				Return {MACHINE_NAME_COLUMN_NAME, MACHINE_ID_COLUMN_NAME}
			End Get
		End Property
		Friend Shared ReadOnly Property PRIMARY_KEY As IEnumerable(Of String)
			Get
				' Composite key: the same name with two different IDs gives two rows.
				Return {MACHINE_NAME_COLUMN_NAME, MACHINE_ID_COLUMN_NAME}
			End Get
		End Property
	End Class

	Protected Overrides ReadOnly Property TableSchemaInner As TableSchemaDefinition
		Get
			Return New TableSchemaDefinition("HiddenMachines",
				New Dictionary(Of String, DbType) From {
					{"MachineName", DbType.String},
					{"MachineID", DbType.String}
				},
				Schema.PRIMARY_KEY,
				New List(Of String)
			)
		End Get
	End Property

	Protected Overrides Function GetItemValue(columnName As String, item As HiddenMachine) As Object
		Select Case columnName
			Case "MachineName"
				Return item.MachineName
			Case "MachineID"
				Return item.MachineID
			Case Else
				Throw New ArgumentException($"column {columnName} not in table {Schema.TABLE_NAME}")
		End Select
	End Function

	Protected Overrides Async Function ReadItems(reader As DbDataReader) As Task(Of List(Of HiddenMachine))
		Dim machineList As New List(Of HiddenMachine)
		Do While Await reader.ReadAsync
			' Read by literal names, which must stay equal to the Schema constants and the names
			' in TableSchemaInner.
			Dim machineName As String = reader.Item("MachineName")
			Dim machineID As String = reader.Item("MachineID")
			machineList.Add(New HiddenMachine(machineName, machineID))
		Loop
		Return machineList
	End Function
End Class
