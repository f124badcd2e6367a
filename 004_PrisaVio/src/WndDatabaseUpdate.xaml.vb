''' <summary>
''' The modal wait window MainWindow shows while the database is being updated; MainWindow closes it
''' once no update is running.
''' </summary>
Public Class WndDatabaseUpdate
    Inherits WPF.DialogWindow

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
