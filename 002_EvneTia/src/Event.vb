Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' DALNOREL Event
''' </summary>
Public Class [Event]
    ''' <summary>
    ''' Event Name
    ''' </summary>
    Public ReadOnly Property Name As String

    ''' <summary>
    ''' Flag which determines if the event is paid
    ''' </summary>
    Public ReadOnly Property IsPaid As Boolean?

    ''' <summary>
    ''' Flag which determines if the event shall be flagged
    ''' </summary>
    Public ReadOnly Property IsFlagged As Boolean

    ''' <summary>
    ''' Event Supervisor
    ''' </summary>
    Public ReadOnly Property Supervisor As Supervisor

    ''' <summary>
    ''' Creates a new event
    ''' </summary>
    ''' <param name="name">The event name</param>
    ''' <param name="isPaid">Determines if the event is paid</param>
    ''' <param name="isFlagged">Determines if the event is flagged</param>
    ''' <param name="supervisor">The event supervisor, or null for ALL</param>
    Public Sub New(ByVal name As String, ByVal isPaid As Boolean?, ByVal isFlagged As Boolean, Optional ByVal supervisor As Supervisor = Nothing)
        ' Every property is read-only, so values go to the generated backing fields and an event
        ' cannot change after construction.
        Me._Name = name
        ' IsPaid has three states: True, False, or Nothing, which is distinct from False.
        Me._IsPaid = isPaid
        Me._IsFlagged = isFlagged
        Me._Supervisor = supervisor
    End Sub
End Class
