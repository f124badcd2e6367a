' Extension helpers: one turns a DateTime's time of day into fractional hours, and two overloads
' read a data reader column by name or by ordinal, returning a caller-supplied default instead of
' DBNull.
Imports System.Runtime.CompilerServices
Imports System.Data.Common

Public Module ExtensionModule


    <Extension> _
    Public Function ToDecimalHours(ByVal dateTime As DateTime) As Double
        ' The date part is ignored and milliseconds are dropped, so 14:30:36 gives 14 + 0.5 + 0.01
        ' = 14.51.
        Return dateTime.Hour + (dateTime.Minute / 60.0) + dateTime.Second / 3600.0
    End Function

    'Gets a value from a SQLite data reader avoiding DbNull as result.
    <Extension()> _
    Public Function ItemNoDbNull(ByVal reader As DbDataReader, columnName As String, Optional ByVal valueIfDbNull As Object = Nothing) As Object
        Dim output As Object = reader.Item(columnName)
        If IsDBNull(output) Then
            Return valueIfDbNull
        Else
            Return output
        End If
    End Function

    <Extension()> _
    Public Function ItemNoDbNull(ByVal reader As DbDataReader, columnIndex As Integer, Optional ByVal valueIfDbNull As Object = Nothing) As Object
        Dim output As Object = reader.Item(columnIndex)
        If IsDBNull(output) Then
            Return valueIfDbNull
        Else
            Return output
        End If
    End Function

End Module
