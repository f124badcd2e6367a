Imports System.Windows.Controls

Namespace Data
    ''' <summary>
    ''' One chart of WndSplitDebug: a sequence of log lines, its no-data lines and its events.
    ''' </summary>
    Public Class UscSplitDebug
        Inherits UserControl
    End Class
End Namespace
