Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace FTP
    ''' <summary>
    ''' Shared functions that turn a string into Base64 DES ciphertext and back; both build the key
    ''' from _key the same way and use ECB mode, so output of one decrypts only through the other
    ''' while key and mode match.
    ''' </summary>
    Public Class DESEncryption
        Private Shared ReadOnly _key As String = "YOUR_ENCRYPTION_KEY_HERE"

        ' Take UTF8 bytes of key, truncate to 8 bytes for the DES (64-bit) key size
        Public Shared Function EncryptString(ByVal plainText As String) As String
            Dim encryptedText As String

            ' Null or empty input returns an empty string instead of ciphertext.
            If plainText IsNot Nothing AndAlso plainText.Length > 0 Then
                Using descAlg = DES.Create()
                    descAlg.Key = Encoding.UTF8.GetBytes(_key).Take(8).ToArray()
                    ' ECB uses no IV, so the same plaintext always gives the same ciphertext under
                    ' this key.
                    descAlg.Mode = CipherMode.ECB

                    Dim encryptor = descAlg.CreateEncryptor()

                    ' Allocate stream for encrypted data
                    Using cipherTextStream = New MemoryStream()
                        Using encryptStream = New CryptoStream(cipherTextStream, encryptor, CryptoStreamMode.Write)
                            Using encryptWriter = New StreamWriter(encryptStream)
                                ' StreamWriter encodes the text as UTF-8 by default before it is
                                ' encrypted.
                                encryptWriter.Write(plainText)
                            End Using

                            ' The End Using above disposes the writer, which closes the
                            ' CryptoStream and flushes the final padded block; reading the
                            ' MemoryStream before that would miss it, and ToArray still works on
                            ' the closed stream.
                            encryptedText = Convert.ToBase64String(cipherTextStream.ToArray())
                        End Using
                    End Using
                End Using
            Else
                ' Nothing to encrypt
                encryptedText = ""
            End If

            Return encryptedText
        End Function

        Public Shared Function DecryptString(ByVal cipherText As String) As String
            Dim decryptedText As String

            ' Null or empty input returns an empty string; text that is not valid Base64 makes
            ' FromBase64String throw.
            If Not String.IsNullOrEmpty(cipherText) Then
                Dim key As Byte() = Encoding.UTF8.GetBytes(_key).Take(8).ToArray()
                Dim cipherTextBytes = Convert.FromBase64String(cipherText)

                Using descAlg = DES.Create()
                    descAlg.Key = key
                    descAlg.Mode = CipherMode.ECB

                    Dim decryptor = descAlg.CreateDecryptor()

                    Using cipherTextStream = New MemoryStream(cipherTextBytes)
                        Using decryptStream = New CryptoStream(cipherTextStream, decryptor, CryptoStreamMode.Read)
                            Using decryptReader = New StreamReader(decryptStream)
                                ' The reader decodes the decrypted bytes as UTF-8 by default,
                                ' matching the writer in EncryptString.
                                decryptedText = decryptReader.ReadToEnd()
                            End Using
                        End Using
                    End Using
                End Using
            Else
                ' Nothing to decrypt
                decryptedText = ""
            End If

            Return decryptedText
        End Function
    End Class
End Namespace
