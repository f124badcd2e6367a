' Holds a supervisor's contact details as editable properties, each raising PropertyChanged with
' its own name so bound views refresh field by field. The ID is fixed at construction and is the
' only value Equals compares, so two instances with the same ID but different details count as
' equal. The constructor writes the backing fields directly and raises no change events.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class Supervisor
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Identity key used by Equals; it cannot change after construction.
    ''' </summary>
    Public ReadOnly Property ID As Long

    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the new value equals the
    ''' old one; the other setters below behave the same way.
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Address As String
        Get
            Return _address
        End Get
        Set(value As String)
            _address = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property City As String
        Get
            Return _city
        End Get
        Set(value As String)
            _city = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property PostalCode As String
        Get
            Return _postalCode
        End Get
        Set(value As String)
            _postalCode = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Telephone As String
        Get
            Return _telephone
        End Get
        Set(value As String)
            _telephone = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Company As String
        Get
            Return _company
        End Get
        Set(value As String)
            _company = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property Other As String
        Get
            Return _other
        End Get
        Set(value As String)
            _other = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Backing fields for the properties above; writing them directly bypasses change notification,
    ''' as the constructor does.
    ''' </summary>
    Private _name As String
    Private _address As String
    Private _city As String
    Private _postalCode As String
    Private _telephone As String
    Private _email As String
    Private _company As String
    Private _other As String

    Public Sub New(id As Long, name As String, address As String, city As String, postalCode As String, telephone As String, email As String, company As String, other As String)
        Me.ID = id
        Me._name = name
        Me._address = address
        Me._city = city
        Me._postalCode = postalCode
        Me._telephone = telephone
        Me._email = email
        Me._company = company
        Me._other = other
    End Sub

    ''' <summary>
    ''' Returns False for Nothing or any other type; otherwise only the IDs decide.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf (obj) IsNot Supervisor Then
            Return False
        End If
        Return CType(obj, Supervisor).ID = ID
    End Function

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so each setter raises the event for
    ''' itself without passing a string.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional callerMemberName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(callerMemberName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
