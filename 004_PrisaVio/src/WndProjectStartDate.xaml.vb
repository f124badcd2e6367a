Imports C1.WPF.DateTimeEditors
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class WndProjectStartDate
    Inherits WPF.DialogWindow

    Public ReadOnly Property SelectedDate As DateTime?
        Get
            ' Nothing when no date was picked, since confirming does not require one.
            Return Me.DatePicker.SelectedDate
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' Clears any forced cursor so the dialog is usable.
        Mouse.OverrideCursor = Nothing

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

    Private Sub BtnConfirmer_OnClick(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = True
    End Sub

End Class
