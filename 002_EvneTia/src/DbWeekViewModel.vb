Imports System.ComponentModel

''' <summary>
''' Wraps a <see cref="DbWeek"/> for binding. Approbation and ApprovedBy write through to the week
''' and raise PropertyChanged, so the machine tree and the week commands see a saved change.
''' </summary>
Public Class DbWeekViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The wrapped week; its comment is bound directly.
    ''' </summary>
    Public ReadOnly Property DbWeek As DbWeek

    Public Property Approbation As DbWeekApprobation
        Get
            Return DbWeek.Approbation
        End Get
        Set(value As DbWeekApprobation)
            DbWeek.Approbation = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Approbation)))
        End Set
    End Property

    Public Property ApprovedBy As String
        Get
            Return DbWeek.ApprovedBy
        End Get
        Set(value As String)
            DbWeek.ApprovedBy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ApprovedBy)))
        End Set
    End Property

    Public Sub New(dbWeek As DbWeek)
        Me.DbWeek = dbWeek
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
