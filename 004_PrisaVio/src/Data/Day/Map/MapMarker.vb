' An unchanging map point that holds coordinates, a time stamp and an exclusion flag, all set once
' by the constructor. Only the selection state can change, and it notifies bindings through
' PropertyChanged.
Namespace Data.Day.Map
Public Class MapMarker
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property XCoord As Double

    Public ReadOnly Property YCoord As Double

    Public ReadOnly Property TimeStamp As Date

    Public ReadOnly Property IsExcluded As Boolean

    Private _isSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(ByVal value As Boolean)
            Me._isSelected = value
            ' Raised on every set, even when the value is the same as before.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property

    Public Sub New(ByVal xCoord As Double, ByVal yCoord As Double, ByVal timeStamp As DateTime, ByVal isExcluded As Boolean)
        Me.XCoord = xCoord
        Me.YCoord = yCoord
        Me.TimeStamp = timeStamp
        Me.IsExcluded = isExcluded
    End Sub

End Class
End Namespace
