Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' DALNOREL contractor
''' </summary>
Public Class Contractor
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Contractor ID
    ''' </summary>
    Public ReadOnly Property ID As Long

    ''' <summary>
    ''' Contractor Name
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            ' Fires on every assignment, even when the new value equals the old one.
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Private variable for Name Property
    ''' </summary>
    Private _name As String

    ''' <summary>
    ''' Contractor Address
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
    ''' Contractor city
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
    ''' Contractor postal code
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
    ''' Contractor telephone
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
    ''' Contractor email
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
    ''' Contractor other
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
    ''' Creates a new contractor
    ''' </summary>
    ''' <param name="id">The contractor ID</param>
    ''' <param name="name">The contractor name</param>
    ''' <param name="address">The contractor address</param>
    ''' <param name="city">The contractor city</param>
    ''' <param name="postalCode">The contractor postal code</param>
    ''' <param name="telephone">The contractor phone (if any)</param>
    ''' <param name="email">The contractor email</param>
    ''' <param name="other">Other details (if any)</param>
    Public Sub New(ByVal id As Long, ByVal name As String, ByVal address As String, ByVal city As String, ByVal postalCode As String, ByVal telephone As String, ByVal email As String, ByVal other As String)
        ' ID is read-only, so it is set once here and equality stays the same for the object's
        ' lifetime.
        Me.ID = id
        ' Fields are assigned directly, bypassing the setters, so no PropertyChanged events fire
        ' during construction.
        _name = name
        _address = address
        _city = city
        _postalCode = postalCode
        _telephone = telephone
        _email = email
        _other = other
    End Sub

    ''' <summary>
    ''' Checks if the current instance of <see cref="Contractor"/> equals another object
    ''' </summary>
    ''' <param name="obj">The object to check for equality</param>
    ''' <returns><c>True</c> when the two objects are the same, <c>False</c> otherwise</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Subclass instances pass this test too, and it guards the conversion below.
        If TypeOf (obj) Is Contractor Then
            Dim otherContractor As Contractor = obj
            ' Contractors are equal when their IDs match; names, addresses and other details are
            ' ignored. A Nothing or non-Contractor argument returns False.
            Return otherContractor.ID = Me.ID
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Property changed handler
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal callerMemberName As String = Nothing)
        ' The property name comes from CallerMemberName, so each setter reports its own name. With
        ' no subscribers, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(callerMemberName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
