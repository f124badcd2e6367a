Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' DALNOREL Client
''' </summary>
Public Class Client
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Client ID
    ''' </summary>
    Public ReadOnly Property ID As Long

    ''' <summary>
    ''' Client Name
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            ' Raised on every assignment, including one that stores the same value, so bound views
            ' refresh even when nothing changed.
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for Name Property
    ''' </summary>
    Private _name As String

    ''' <summary>
    ''' Client Address
    ''' </summary>
    Public Property Address As String
        Get
            Return _address
        End Get
        Set(ByVal value As String)
            _address = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for Address property
    ''' </summary>
    Private _address As String

    ''' <summary>
    ''' Client city
    ''' </summary>
    Public Property City As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            _city = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for City property
    ''' </summary>
    Private _city As String

    ''' <summary>
    ''' Client postal code
    ''' </summary>
    Public Property PostalCode As String
        Get
            Return _postalCode
        End Get
        Set(ByVal value As String)
            _postalCode = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for PostalCode property
    ''' </summary>
    Private _postalCode As String

    ''' <summary>
    ''' Client telephone
    ''' </summary>
    Public Property Telephone As String
        Get
            Return _telephone
        End Get
        Set(ByVal value As String)
            _telephone = value
            OnPropertyChanged()
        End Set
    End Property
    Private _telephone As String

    ''' <summary>
    ''' Client email
    ''' </summary>
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for email property
    ''' </summary>
    Private _email As String

    ''' <summary>
    ''' Client company
    ''' </summary>
    Public Property Company As String
        Get
            Return _company
        End Get
        Set(ByVal value As String)
            _company = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for Company property
    ''' </summary>
    Private _company As String

    ''' <summary>
    ''' Client other
    ''' </summary>
    Public Property Other As String
        Get
            Return _other
        End Get
        Set(ByVal value As String)
            _other = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for Other property
    ''' </summary>
    Private _other As String

    ''' <summary>
    ''' Creates a new client
    ''' </summary>
    ''' <param name="id">The client ID</param>
    ''' <param name="name">The client name</param>
    ''' <param name="address">The client address</param>
    ''' <param name="city">The client city</param>
    ''' <param name="postalCode">The client postal code</param>
    ''' <param name="telephone">The client phone (if any)</param>
    ''' <param name="email">The client email</param>
    ''' <param name="company">The client company</param>
    ''' <param name="other">Other details (if any)</param>
    Public Sub New(ByVal id As Long, ByVal name As String, ByVal address As String, ByVal city As String, ByVal postalCode As String, ByVal telephone As String, ByVal email As String, ByVal company As String, ByVal other As String)
        ' ID has no setter and is fixed here for the life of the object, which keeps the result of
        ' Equals stable.
        Me.ID = id
        ' The constructor writes the backing fields directly, so building a client raises no
        ' PropertyChanged events.
        _name = name
        _address = address
        _city = city
        _postalCode = postalCode
        _telephone = telephone
        _email = email
        _company = company
        _other = other
    End Sub

    ''' <summary>
    ''' Checks if the current instance of <see cref="Client"/> equals another object
    ''' </summary>
    ''' <param name="obj">The object to check for equality</param>
    ''' <returns><c>True</c> when the two objects are the same, <c>False</c> otherwise</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' TypeOf also accepts subclasses of Client, and it guards the conversion on the next line.
        If TypeOf obj Is Client Then
            Dim otherClient As Client = obj
            ' Identity is the ID alone: two clients with the same ID are equal even when every
            ' other property differs. Nothing and objects of other types fall through to False.
            Return otherClient.ID = Me.ID
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Property changed handler
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal callerMemberName As String = Nothing)
        ' CallerMemberName fills in the calling property's name, so each setter reports "Name",
        ' "City" and so on without passing it. RaiseEvent with no subscribers does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(callerMemberName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
