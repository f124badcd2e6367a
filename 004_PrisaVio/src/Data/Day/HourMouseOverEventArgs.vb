' Passes an hour to mouse-over handlers as a nullable Double that is fixed when the object is
' built.
Namespace Data.Day
    Public Class HourMouseOverEventArgs : Inherits EventArgs
        Public ReadOnly Property Hour As Double?
        Public Sub New(hour As Double?)
            Me.Hour = hour
        End Sub
    End Class
End Namespace
