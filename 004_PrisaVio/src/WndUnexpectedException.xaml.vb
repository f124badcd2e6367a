Imports System.Diagnostics
Imports System.Windows
Imports AsyncFriendlyStackTrace

Public Class WndUnexpectedException
    ''' <summary>
    ''' Kept so the send button can rebuild the same report after the dialog is built.
    ''' </summary>
    Dim _exception As Exception

    ''' <summary>
    ''' Private, so dialogs are only created through Show, which also sets the owner and shows them
    ''' modally.
    ''' </summary>
    Private Sub New(exception As Exception)
        MyBase.New
        InitializeComponent()
        _exception = exception
        txtDetails.Text = GetExceptionDisplayString(exception)
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub btnSendErrorReport_Click(sender As Object, e As RoutedEventArgs) Handles btnSendErrorReport.Click
        ' Only the body is escaped, so the report's line breaks and special characters survive
        ' inside the mailto query.
        Dim mailtoUri = String.Format("mailto:support@vendor.example?subject=DALNOREL Windows : Rapport d'erreur&body={0}", Uri.EscapeDataString(GetExceptionDisplayString(_exception)))
        Process.Start(mailtoUri)
    End Sub

    Shared Sub Show(ex As Exception, callerWindow As Window)
        Dim dialog = New WndUnexpectedException(ex)
        ' WPF refuses an owner that has not been shown, so a hidden or missing caller leaves the
        ' dialog without an owner.
        If callerWindow IsNot Nothing AndAlso callerWindow.IsVisible Then
            dialog.Owner = callerWindow
        End If
        dialog.ShowDialog()
    End Sub

    Shared Function GetExceptionDisplayString(ex As Exception) As String
        Dim report = ""
        Dim appVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
        appVersion = appVersion.Substring(0, appVersion.LastIndexOf("."))
        report &= appVersion & vbCrLf & vbCrLf
        ' The report is the version, a blank line, then the async-friendly trace with each "(?)"
        ' rewritten as ".MoveNext()".
        Return report & ex.ToAsyncString().Replace("(?)", ".MoveNext()")
    End Function
End Class
