Imports System.IO.Compression
Imports System.IO
Imports System.Windows.Forms

Friend Class CompressionUtility

    ''' <summary>
    ''' Inflates everything left in piStream into a new MemoryStream, whose Position stays at the
    ''' end, so callers must seek to 0 before reading it.
    ''' </summary>
    Friend Shared Function Decompress(ByVal piStream As System.IO.Stream) As System.IO.MemoryStream
        Dim loMemoryStream As New MemoryStream
        ' leaveOpen True keeps piStream open after this GZipStream is disposed, so the caller
        ' still owns and closes it.
        Using loCompressionStream As New GZipStream(piStream, CompressionMode.Decompress, True)

            Dim loBuffer(1023) As Byte

            Do

                Dim liBufferCount As Integer
                liBufferCount = loCompressionStream.Read(loBuffer, 0, loBuffer.Length)

                If 0 = liBufferCount Then
                    Exit Do
                End If

                loMemoryStream.Write(loBuffer, 0, liBufferCount)
            Loop
            loCompressionStream.Close()
        End Using
        Return loMemoryStream
    End Function

    ''' <summary>
    ''' Compresses piStream from its current position to its end. Closing the GZipStream writes the
    ''' gzip footer, and leaveOpen True keeps loMemoryStream usable afterward. The result's Position
    ''' is left at the end.
    ''' </summary>
    Friend Shared Function Compress(ByVal piStream As System.IO.Stream) As System.IO.MemoryStream
        Dim loMemoryStream As New MemoryStream
        Using loCompressionStream As New GZipStream(loMemoryStream, CompressionMode.Compress, True)

            Dim loBuffer(1023) As Byte

            Do

                Dim liBufferCount As Integer
                liBufferCount = piStream.Read(loBuffer, 0, loBuffer.Length)

                If 0 = liBufferCount Then
                    Exit Do
                End If

                loCompressionStream.Write(loBuffer, 0, liBufferCount)
            Loop
            loCompressionStream.Flush()
            loCompressionStream.Close()
        End Using
        Return loMemoryStream
    End Function

End Class
