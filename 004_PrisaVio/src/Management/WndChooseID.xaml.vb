' Dialog that lets the user pick one ID from a supplied list, then reports the choice through
' DialogResult and SelectedID.
Imports System.Windows

Namespace Management
Public Class WndChooseID : Inherits PrisaVio.WPF.DialogWindow
    Private _IDs As List(Of String)

    Public ReadOnly Property IDs As List(Of String)
        Get
            Return Me._IDs
        End Get
    End Property

    Public ReadOnly Property SelectedID As String
        Get
            ' Requires a selection: with none, SelectedItem is Nothing and ToString throws.
            Return listBox.SelectedItem.ToString
        End Get
    End Property

    Public Sub New(ids As List(Of String))
        Me._IDs = ids

        InitializeComponent()
    End Sub

    Private Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)
        ' True tells the ShowDialog caller to read SelectedID.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnAnnuler_OnClick(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
End Namespace
