Imports System.Windows
Imports System.Windows.Controls
Imports ZXing
Imports ZXing.Common

Namespace Management
    ''' <summary>
    ''' Shows a payload as a QR code, for a field device to scan.
    ''' </summary>
    Public Class QRCodeManager

        Public Shared Sub ShowQRCodeWindow(payload As String, owner As Window)
            ' Each code is drawn as a 400 by 400 image.
            Dim writer As New ZXing.Presentation.BarcodeWriter With {
                .Format = BarcodeFormat.QR_CODE,
                .Options = New EncodingOptions With {.Width = 400, .Height = 400}
            }
            ' The window sizes itself to the image, and Stretch None keeps the image at the size
            ' it was drawn.
            Dim window As New WPF.DialogWindow With {
                .Title = My.Resources.ShowQRCodes,
                .Owner = owner,
                .SizeToContent = SizeToContent.WidthAndHeight,
                .ResizeMode = ResizeMode.NoResize,
                .Content = New Image With {.Source = writer.Write(payload), .Stretch = Media.Stretch.None}
            }
            ' Blocks until the user closes the window.
            window.ShowDialog()
        End Sub

    End Class
End Namespace
