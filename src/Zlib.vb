''' <summary>
''' The zlib form (RFC 1950) of the compressed files: a two-byte header, deflate data, and the
''' Adler-32 sum of the uncompressed bytes, over the framework's deflate.
''' </summary>
Public Class Zlib

    ''' <summary>
    ''' Inflates input into output, at most expectedLength bytes, and returns how many it gave.
    ''' </summary>
    Public Function DeCompressBytes(ByVal input() As Byte, ByVal expectedLength As Integer, ByVal output() As Byte) As Integer
        Dim count As Integer = 0
        Dim source As New IO.MemoryStream(input, 2, input.Length - 2)
        Using inflater As New IO.Compression.DeflateStream(source, IO.Compression.CompressionMode.Decompress)
            Dim n As Integer = -1
            While count < expectedLength And n <> 0
                n = inflater.Read(output, count, expectedLength - count)
                count += n
            End While
        End Using
        Return count
    End Function

    ''' <summary>
    ''' Replaces bytes with their zlib form. Nothing as level gives the default compression.
    ''' </summary>
    Public Sub CompressBytes(ByRef bytes() As Byte, ByVal level As IO.Compression.CompressionLevel)
        Dim target As New IO.MemoryStream
        target.WriteByte(&H78) : target.WriteByte(&H9C)
        Using deflater As New IO.Compression.DeflateStream(target, level, True)
            deflater.Write(bytes, 0, bytes.Length)
        End Using
        ' Adler-32 of the uncompressed bytes, most significant byte first.
        Dim a As UInteger = 1, b As UInteger = 0
        For Each value As Byte In bytes
            a = (a + value) Mod 65521UI
            b = (b + a) Mod 65521UI
        Next
        Dim sum() As Byte = BitConverter.GetBytes((b << 16) Or a)
        Array.Reverse(sum)
        target.Write(sum, 0, 4)
        bytes = target.ToArray
    End Sub

End Class
