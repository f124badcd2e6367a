' Stand-in for Ookii.Dialogs.Wpf.VistaFolderBrowserDialog (Ookii.Dialogs.Wpf.dll), a folder picker. The stand-in shows
' the framework's Windows Forms folder browser.

Imports System.Windows.Interop

Namespace Ookii.Dialogs.Wpf

    Public Class VistaFolderBrowserDialog

        ''' <summary>
        ''' The folder picked, once ShowDialog returned True.
        ''' </summary>
        Public Property SelectedPath As String

        Public Function ShowDialog() As Boolean?
            Return ShowDialog(Nothing)
        End Function

        ''' <summary>
        ''' Shows the picker over owner (none when Nothing); True when a folder was picked.
        ''' </summary>
        Public Function ShowDialog(owner As Window) As Boolean?
            Using dialog As New System.Windows.Forms.FolderBrowserDialog() With {.SelectedPath = SelectedPath}
                Dim result = If(owner Is Nothing, dialog.ShowDialog(), dialog.ShowDialog(New OwnerWindow(owner)))
                If result <> System.Windows.Forms.DialogResult.OK Then Return False
                SelectedPath = dialog.SelectedPath
                Return True
            End Using
        End Function

        ''' <summary>
        ''' A WPF window as the owner of a Windows Forms dialog.
        ''' </summary>
        Private Class OwnerWindow
            Implements System.Windows.Forms.IWin32Window

            Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle

            Public Sub New(window As Window)
                _Handle = New WindowInteropHelper(window).Handle
            End Sub
        End Class

    End Class

End Namespace
