' Stand-in for Xceed.Compression.Formats.GZipCompressedStream (Xceed Compression): only its shared
' Compress and Decompress of a byte array, handed on to System.IO.Compression.GZipStream.
Imports System.IO.Compression

Namespace Xceed.Compression.Formats
    Public Class GZipCompressedStream

        Public Shared Function Compress(ByVal buffer As Byte()) As Byte()
            Using output As New MemoryStream()
                Using gz As New GZipStream(output, CompressionMode.Compress, True)
                    gz.Write(buffer, 0, buffer.Length)
                End Using
                Return output.ToArray()
            End Using
        End Function

        Public Shared Function Decompress(ByVal buffer As Byte()) As Byte()
            Using input As New MemoryStream(buffer), gz As New GZipStream(input, CompressionMode.Decompress), output As New MemoryStream()
                gz.CopyTo(output)
                Return output.ToArray()
            End Using
        End Function

    End Class
End Namespace
