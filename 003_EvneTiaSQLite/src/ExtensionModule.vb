' Extension helpers that read a named column from a DataRow or DbDataReader and hand back a
' caller-chosen fallback instead of DBNull.
Imports System.Runtime.CompilerServices

Friend Module ExtensionModule

    <Extension()>
    Public Function ItemNoDbNull(dataRow As DataRow, columnName As String, Optional valueIfDbNull As Object = Nothing) As Object
        Dim value = dataRow(columnName)
        ' Only DBNull is swapped out: a real value comes back unchanged, and the fallback defaults
        ' to Nothing.
        If IsDBNull(value) Then
            Return valueIfDbNull
        Else
            Return value
        End If
    End Function

    <Extension()>
    Public Function ItemNoDbNull(reader As Common.DbDataReader, columnName As String, Optional valueIfDbNull As Object = Nothing) As Object
        Dim value = reader(columnName)
        If IsDBNull(value) Then
            Return valueIfDbNull
        Else
            Return value
        End If
    End Function

End Module
