' Dialog for editing a time adjustment. The caller passes the starting TimeSpan, shows the dialog
' and, when it returns True, reads Adjustment back. The property raises PropertyChanged so that
' bindings in the XAML follow changes.
Imports System.ComponentModel
Imports System.Windows

Namespace Data.Day
    Public Class WndAdjustment : Inherits WPF.DialogWindow : Implements INotifyPropertyChanged

        Private _adjustment As TimeSpan

        Public Property Adjustment As TimeSpan
            Get
                Return _adjustment
            End Get
            Set(value As TimeSpan)
                _adjustment = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Adjustment)))
            End Set
        End Property

        Public Sub New(adjustment As TimeSpan)
            ' The backing field is set before InitializeComponent, so bindings read the initial
            ' value without a change notification being raised.
            Me._adjustment = adjustment
            InitializeComponent()
        End Sub

        Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
            ' Setting DialogResult to True is what tells the caller to accept the new Adjustment.
            DialogResult = True
            Me.Close()
        End Sub

        Private Sub TimeSpanUpDown_OnSpinned(sender As Object, e As Xceed.Wpf.Toolkit.SpinEventArgs)
            ' After each spin, the selected part is reset to minutes, so the next spin steps
            ' minutes again.
            TimeSpanUpDown.CurrentDateTimePart = Xceed.Wpf.Toolkit.DateTimePart.Minute
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
