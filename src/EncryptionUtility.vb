Imports System.IO
Imports System.Windows.Forms
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Public Class EncryptionUtility

    ''' <summary>
    ''' Wraps TripleDESCryptoServiceProvider with a key and IV fixed in fields, so output from one
    ''' instance decrypts in any other.
    ''' </summary>
    Private Class TripleDES

        ''' <summary>
        ''' 24 bytes is the three-key length TripleDES accepts; changing these bytes makes data
        ''' encrypted earlier undecryptable.
        ''' </summary>
        Private cKey() As Byte = {1, _
                                  2, _
                                  3, _
                                  4, _
                                  5, _
                                  6, _
                                  7, _
                                  8, _
                                  9, _
                                  10, _
                                  11, _
                                  12, _
                                   13, _
                                   14, _
                                   15, _
                                   16, _
                                   17, _
                                   18, _
                                   19, _
                                   20, _
                                   21, _
                                   22, _
                                   23, _
                                   24}
        ''' <summary>
        ''' Must match the 8-byte TripleDES block size, or CreateEncryptor and CreateDecryptor
        ''' reject it.
        ''' </summary>
        Private cIV() As Byte = {65, 110, 68, 26, 69, 178, 200, 219}    '8 bytes

        ''' <summary>
        ''' Encodes as UTF-8, and Decrypt decodes the same way, so the pair round-trips any string.
        ''' </summary>
        Public Function Encrypt(ByVal plainText As String) As Byte()
            ' convert text to bytes
            Dim bytes As Byte() = (New UTF8Encoding).GetBytes(plainText)
            Return EncryptDecrypt(bytes, False)
        End Function

        Public Function Decrypt(ByVal inputInBytes As Byte()) As String
            Return (New UTF8Encoding).GetString(EncryptDecrypt(inputInBytes, True))
        End Function

        ''' <summary>
        ''' Wraps the array in a read-only MemoryStream and hands it to the stream overload.
        ''' </summary>
        Private Function EncryptDecrypt(ByVal piData() As Byte, ByVal piDecrypt As Boolean) As Byte()
            Dim loMemoryStream As New MemoryStream(piData, 0, piData.Length)


            loMemoryStream = EncryptDecrypt(loMemoryStream, piDecrypt)
            loMemoryStream.Position = 0
            ' ToArray copies the whole buffer, whatever Position is.
            Return loMemoryStream.ToArray

        End Function

        ''' <summary>
        ''' Picks an encryptor or decryptor from piDecrypt and pushes piStream through a write-mode
        ''' CryptoStream in 1 KB chunks. The output is copied into a new stream whose Position is
        ''' left at its end.
        ''' </summary>
        Private Function EncryptDecrypt(ByVal piStream As Stream, ByVal piDecrypt As Boolean) As System.IO.MemoryStream

            Dim loCryptoServiceProvider As New TripleDESCryptoServiceProvider
            Dim loCryptoTransformer As ICryptoTransform

            If piDecrypt Then
                loCryptoTransformer = loCryptoServiceProvider.CreateDecryptor(cKey, cIV)
            Else
                loCryptoTransformer = loCryptoServiceProvider.CreateEncryptor(cKey, cIV)
            End If

            Dim loReturnStream As New MemoryStream
            Using loStream As New MemoryStream
                Using loCryptoStream As New CryptoStream(loStream, _
                                                                 loCryptoTransformer, _
                                                                 CryptoStreamMode.Write)
                    Dim loBuffer(1023) As Byte
                    Do


                        Dim liBufferCount As Integer
                        liBufferCount = piStream.Read(loBuffer, 0, loBuffer.Length)

                        If 0 = liBufferCount Then
                            Exit Do
                        End If

                        loCryptoStream.Write(loBuffer, 0, liBufferCount)

                    Loop
                    ' Writes the final block with the provider's default PKCS7 padding, so
                    ' encrypting 4 bytes gives 8 and encrypting 8 gives 16. When decrypting, a
                    ' wrong key or corrupt data fails the padding check and throws here.
                    loCryptoStream.FlushFinalBlock()
                    ' Copying only after FlushFinalBlock ensures the last block is included.
                    loStream.WriteTo(loReturnStream)

                    loCryptoStream.Close()
                End Using
                loStream.Close()

            End Using

            Return loReturnStream
        End Function

        Friend Function EncryptStream(ByVal decryptedStream As Stream) As MemoryStream
            Return EncryptDecrypt(decryptedStream, False)
        End Function

        Friend Function DecryptStream(ByVal encryptedStream As Stream) As MemoryStream
            Return EncryptDecrypt(encryptedStream, True)
        End Function
    End Class

    ''' <summary>
    ''' A fresh TripleDES per call still gives matching results, since the key and IV are fixed
    ''' fields.
    ''' </summary>
    Friend Shared Function EncryptStream(ByVal decryptedStream As Stream) As MemoryStream
        Dim loTripleDES As New EncryptionUtility.TripleDES
        Return loTripleDES.EncryptStream(decryptedStream)
    End Function

    Friend Shared Function DecryptStream(ByVal encryptedStream As Stream) As MemoryStream
        Dim loTripleDES As New EncryptionUtility.TripleDES
        Return loTripleDES.DecryptStream(encryptedStream)
    End Function


    ''' <summary>
    ''' Encrypts and then decrypts "Test" and shows the recovered text in a message box.
    ''' </summary>
    Public Shared Sub UnitTest()

        Dim loTripleDES As New TripleDES
        MsgBox(loTripleDES.Decrypt(loTripleDES.Encrypt("Test")))
    End Sub
End Class
