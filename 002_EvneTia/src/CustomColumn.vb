Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' DALNOREL custom column
''' </summary>
Public Class CustomColumn
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Custom Column name
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            ' Raised on every assignment, whether or not the value changed.
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for the Name Property
    ''' </summary>
    Private _name As String

    ''' <summary>
    ''' Custom Column Type
    ''' </summary>
    Public Property Type As CustomColumnType
        Get
            Return _type
        End Get
        Set(ByVal value As CustomColumnType)
            _type = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for the Type property
    ''' </summary>
    Private _type As CustomColumnType

    ''' <summary>
    ''' Available Custom Column Types
    ''' </summary>
    Public Enum CustomColumnType
        ''' <summary>
        ''' Text Column
        ''' </summary>
        [Text]

        ''' <summary>
        ''' Numeric Column
        ''' </summary>
        [Numeric]

        ''' <summary>
        ''' Checkbox
        ''' </summary>
        [Boolean]
    End Enum

    ''' <summary>
    ''' Creates a new Custom Column
    ''' </summary>
    ''' <param name="name">The column name</param>
    ''' <param name="type">The column type (one of the <see cref="CustomColumnType"/> enum members</param>
    Public Sub New(ByVal name As String, ByVal type As CustomColumnType)
        ' Backing fields are set directly, so construction raises no events.
        _name = name
        _type = type
    End Sub

    ''' <summary>
    ''' Checks if the current instance of <see cref="CustomColumn"/> equals another object
    ''' </summary>
    ''' <param name="obj">The object to check for equality</param>
    ''' <returns><c>True</c> when the two objects are the same, <c>False</c> otherwise</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is CustomColumn Then
            Dim otherColumn As CustomColumn = obj
            ' Columns match by Name only, so two columns of different Type with the same name are
            ' equal, and renaming a column changes what it equals. VB string comparison treats
            ' Nothing and an empty string as equal.
            Return otherColumn.Name = Me.Name
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Property changed handler
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal callerMemberName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(callerMemberName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
