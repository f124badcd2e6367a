''' <summary>
''' Machine with an ID and a name, where equality, hash and sort order all use only the name, so two
''' machines with different IDs but the same name count as one in sets and dictionaries. CompareTo
''' returns -1 for any object that is not a LogMachine.
''' </summary>
Public Class LogMachine
    Implements IComparable

    Public ReadOnly Property ID As String
    Public ReadOnly Property Name As String

    Public Sub New(id As String, name As String)
        Me._ID = id
        Me._Name = name
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj IsNot LogMachine Then
            Return False
        End If
        Return Name = CType(obj, LogMachine).Name
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim hash As New HashCode()
        hash.Add(Name)
        Return hash.ToHashCode()
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj IsNot LogMachine Then
            Return -1
        End If
        Return Name.CompareTo(CType(obj, LogMachine).Name)
    End Function
End Class
