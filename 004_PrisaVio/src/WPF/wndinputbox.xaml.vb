' A modal text prompt. The shared Show builds the window with a prompt, title and default text,
' sets its owner, and shows it modally. It returns Value when OK is pressed, or Nothing on cancel.
' The OK and Cancel handlers set DialogResult, which is what Show reads to choose the result.
Imports System.Windows
Imports System.Windows.Controls

Namespace WPF
Public Class WndInputBox
    Inherits DialogWindow

    Private _prompt As String
    Private _value As String

    Public Shared Function Show(ownerWindow As Window, prompt As String, title As String, Optional defaultValue As String = "", Optional allowMultiline As Boolean = False) As String
        Dim wnd As New WndInputBox(prompt, title, defaultValue, allowMultiline) With {
            .Owner = ownerWindow
        }
        ' ShowDialog returns a nullable Boolean, and closing from the title bar gives False, so
        ' only the OK button leads to Value being returned.
        If wnd.ShowDialog() Then
            Return wnd.Value
        Else
            Return Nothing
        End If
    End Function

    Public ReadOnly Property Prompt() As String
        Get
            Return _prompt
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
        End Set
    End Property

    Public Sub New(prompt As String, title As String, defaultValue As String, allowMultiline As Boolean)
        _prompt = prompt
        _value = defaultValue
        Me.Title = title

        ' This call is required by the designer.
        InitializeComponent()

        ' Multiline mode top-aligns the label and text and lets Enter insert line breaks instead
        ' of ending input.
        If allowMultiline Then
            label.VerticalAlignment = VerticalAlignment.Top
            txtValue.VerticalContentAlignment = VerticalAlignment.Top
            txtValue.TextWrapping = TextWrapping.Wrap
            txtValue.AcceptsReturn = True
            ' Triples the designed height; for example, 25 becomes 75.
            txtValue.Height += txtValue.Height * 2
            txtValue.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End If

        ' Add any initialization after the InitializeComponent() call.
        txtValue.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        DialogResult = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
        Close()
    End Sub
End Class
End Namespace
