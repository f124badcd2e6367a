Imports System.Windows
Imports System.Windows.Controls

Namespace Import
''' <summary>
''' Logique d'interaction pour WndImportErrors.xaml
''' </summary>
Public Class WndImportErrors
    Inherits WPF.DialogWindow

    ''' <summary>
    ''' Each key becomes one top-level node, and its single child holds the exception's type,
    ''' message and stack trace.
    ''' </summary>
    Public Sub New(errors As Dictionary(Of String, Exception))

        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        For Each err As KeyValuePair(Of String, Exception) In errors
            Dim parentItem As New TreeViewItem
            parentItem.Header = err.Key
            Dim childItem As New TreeViewItem
            ' An exception never thrown has no stack trace; & treats that as empty text.
            childItem.Header = err.Value.GetType.ToString & ": " & err.Value.Message & vbCrLf & err.Value.StackTrace
            parentItem.Items.Add(childItem)
            Me.treeViewErrors.Items.Add(parentItem)
        Next
    End Sub

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
End Namespace
