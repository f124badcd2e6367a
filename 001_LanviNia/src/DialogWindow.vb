Namespace LanviNia
    ''' <summary>
    ''' The base of LanviNia's dialogs (WndAbout). A plain Window: 001 cannot reference the program's own
    ''' dialog base.
    ''' </summary>
    Public Class DialogWindow
        Inherits Window
    End Class
End Namespace
