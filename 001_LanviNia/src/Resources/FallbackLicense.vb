Imports System.IO

Namespace Resources
    ''' <summary>
    ''' The offline product-number licence. The user sends the product number to the maker and enters the
    ''' licence number received. The maker's check of that number is not in these sources, so no number is
    ''' ever accepted: Activate refuses and IsValid is False. The product number and any stored key are kept
    ''' in files under the storage path.
    ''' </summary>
    Friend Class FallbackLicense
        Private ReadOnly _storagePath As String
        Private ReadOnly _productNumberPath As String
        Private ReadOnly _keyPath As String

        Public Sub New(scrambleKey As String, appName As String, storagePath As String)
            _storagePath = storagePath
            _productNumberPath = Path.Combine(storagePath, "fallback.product")
            _keyPath = Path.Combine(storagePath, "fallback.key")
        End Sub

        ''' <summary>
        ''' The stored licence number, or an empty string when none is stored.
        ''' </summary>
        Public ReadOnly Property Key As String
            Get
                Return If(File.Exists(_keyPath), File.ReadAllText(_keyPath), "")
            End Get
        End Property

        ''' <summary>
        ''' Made once, at the first request, and kept under the storage path.
        ''' </summary>
        Public ReadOnly Property ProductNumber As String
            Get
                If Not File.Exists(_productNumberPath) Then
                    Directory.CreateDirectory(_storagePath)
                    File.WriteAllText(_productNumberPath, Guid.NewGuid().ToString("N").Substring(0, 16).ToUpperInvariant())
                End If
                Return File.ReadAllText(_productNumberPath)
            End Get
        End Property

        Public Function IsValid() As Boolean
            Return False
        End Function

        Public Function Activate(licenseNumber As String) As Boolean
            Return False
        End Function

        Public Sub Deactivate()
            If File.Exists(_keyPath) Then File.Delete(_keyPath)
        End Sub
    End Class
End Namespace
