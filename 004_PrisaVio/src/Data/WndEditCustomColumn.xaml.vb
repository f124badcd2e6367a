Imports System.Windows
Imports EvneTia
Imports PrisaVio.WPF

Namespace Data

    ''' <summary>
    ''' Asks for one custom column's value: text, a number, or yes/no as the column's type says.
    ''' </summary>
    Public Class WndEditCustomColumn
        Inherits DialogWindow

        ''' <summary>
        ''' The column whose Type decides which control is shown and how OK turns the input into
        ''' Value.
        ''' </summary>
        Private ReadOnly _column As CustomColumn

        ''' <summary>
        ''' A String, a Double or a Boolean, as the column's type says. Nothing when empty.
        ''' </summary>
        Public Property Value As Object

        ''' <summary>
        ''' Value starts as the value passed in, so it is still that value when the dialog is
        ''' cancelled.
        ''' </summary>
        Public Sub New(column As CustomColumn, value As Object)
            _column = column
            Me.Value = value
            Me.Title = column.Name

            InitializeComponent()

            ' A yes/no column swaps the text box for the check box; every other type edits the
            ' value as text.
            If column.Type = CustomColumn.CustomColumnType.Boolean Then
                txtValue.Visibility = Visibility.Collapsed
                chkValue.Visibility = Visibility.Visible
                ' A value of Nothing starts the box unchecked.
                chkValue.IsChecked = If(value, False)
            Else
                ' Nothing is shown as an empty box, and any other value as its ToString text.
                txtValue.Text = If(value?.ToString, "")
            End If
        End Sub

        Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
            Select Case _column.Type
                Case CustomColumn.CustomColumnType.Boolean
                    ' The second = is a comparison, not an assignment, so Value receives the
                    ' result of testing IsChecked against True.
                    Value = chkValue.IsChecked = True
                Case CustomColumn.CustomColumnType.Numeric
                    Dim number As Double
                    ' An empty box clears the value to Nothing instead of being refused as not a
                    ' number.
                    If txtValue.Text = "" Then
                        Value = Nothing
                    ElseIf Double.TryParse(txtValue.Text, number) Then
                        Value = number
                    Else
                        ' Text that is not a number keeps the dialog open with Value unchanged, so
                        ' the user can correct it.
                        MessageBox.Show(Me, My.Resources.Resources.YouMustSpecifyTheValue, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If
                Case Else
                    Value = If(txtValue.Text = "", Nothing, txtValue.Text)
            End Select
            ' DialogResult True tells the caller that Value now holds the new entry.
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
            Me.DialogResult = False
            Me.Close()
        End Sub

    End Class

End Namespace
