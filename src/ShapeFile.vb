' Reads a shape file, works out its format from the header bytes, and passes the bytes to a
' Unicode text or binary reader that fills a new MstsShape. The file can be UTF-16 text or binary,
' and binary files can be plain or zlib-compressed. For UTF-16 text, only the '@' variant is
' parsed; for 'F' the format code is recorded and nothing is loaded. LoadUnicode and LoadBinary
' record the file name that the Save methods use when given an empty name.
Imports System.IO

Public Class ShapeFile
    Public shape As MstsShape = New MstsShape
    Private readStream As MstsStreamReader
    Private fFileName As String
    ''' <summary>
    ''' Load sets this to "UT", "CT", "UB" or "CB" depending on the branch taken.
    ''' </summary>
    Private fFormat As String = "??"
    'Upper bound of the deflate expansion ratio
    Private Const MaxDeflateRatio As Long = 1032

    Public Sub Load(ByVal filename As String)
        Dim strm As Stream
        Dim bary As Byte()
        Dim iary As Byte()
        Dim temp As Integer

        ' The stream is closed in Finally, even if reading throws.
        strm = File.OpenRead(filename)
        Try
            ReDim bary(1)
            bary(0) = strm.ReadByte
            bary(1) = strm.ReadByte
            ' FF FE is the UTF-16 little-endian byte-order mark.
            If bary(0) = 255 And bary(1) = 254 Then
                'Unicode
                strm.Position = 16
                ' The byte at offset 16 selects the text variant.
                temp = strm.ReadByte
                Select Case temp
                    Case Asc("@")
                        strm.Position = 0
                        ReDim bary(strm.Length - 1)
                        ' The whole file, including the byte-order mark, goes to the text reader.
                        strm.Read(bary, 0, strm.Length)
                        LoadUnicode(filename, bary)
                        fFormat = "UT"
                    Case Asc("F")
                        fFormat = "CT"
                    Case Else
                        fFormat = "??"
                End Select
            ElseIf bary(0) = Asc("S") And bary(1) = Asc("I") Then
                'Binary
                strm.Position = 7
                ' The byte at offset 7 selects the binary variant.
                temp = strm.ReadByte
                Select Case temp
                    Case Asc("@")
                        strm.Position = 16
                        ' The 16-byte header is skipped, so the reader gets only the payload.
                        ReDim bary(strm.Length - 16 - 1)
                        strm.Read(bary, 0, strm.Length - 16)
                        LoadBinary(filename, bary)
                        fFormat = "UB"
                    Case Asc("F")
                        fFormat = "CB"
                        strm.Position = 8
                        ReDim iary(3)
                        strm.Read(iary, 0, 4)
                        ' Bytes 8 to 11 give the declared uncompressed size.
                        Dim ulen As UInt32 = BitConverter.ToUInt32(iary, 0)
                        strm.Position = 16
                        ReDim bary(strm.Length - 16 - 1)
                        strm.Read(bary, 0, strm.Length - 16)
                        ' A 50-byte payload allows at most 51,600 bytes; a larger declared size
                        ' leaves the shape unloaded, though fFormat is already "CB".
                        If ulen = 0 OrElse ulen > CUInt(Integer.MaxValue) OrElse CLng(ulen) > CLng(bary.Length) * MaxDeflateRatio Then Exit Select 'invalid length
                        Dim ubary(ulen - 1) As Byte
                        Dim decompress As New Zlib
                        ' The bytes returned must exactly match the declared size, or nothing is
                        ' loaded.
                        If decompress.DeCompressBytes(bary, CInt(ulen), ubary) <> ulen Then Exit Select 'decompress error
                        LoadBinary(filename, ubary)
                    Case Else
                        'should not happen
                        fFormat = "??"
                End Select
            Else
                MsgBox("Unknown format for file '" & filename & "'")
            End If
        Finally
            strm.Close()
        End Try
    End Sub

    Public Sub LoadUnicode(ByVal fileName As String, ByVal bytes As Byte())
        fFileName = fileName
        ' A fresh shape stops data from an earlier load from mixing with this one.
        shape = New MstsShape
        readStream = New MstsUniReader
        readStream.OpenReadBytes(fileName, "s"c, "1"c, bytes)
        Dim tok As MstsToken = readStream.PeekStart
        Try
            ' A parse error is shown in a message box and is not rethrown.
            readStream.ReadParameter(tok, shape)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' This runs whether or not parsing failed.
        readStream.closeRead()
    End Sub

    Public Sub LoadBinary(ByVal fileName As String, ByVal bytes As Byte())
        fFileName = fileName
        shape = New MstsShape
        readStream = New MstsBinReader
        readStream.OpenReadBytes(fileName, "s"c, "1"c, bytes)
        Dim tok As MstsToken = readStream.PeekStart
        Try
            readStream.ReadParameter(tok, shape)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        readStream.closeRead()
    End Sub

    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        ' An empty name writes back to the file the held shape was loaded from.
        If fileName = "" Then fileName = fFileName
        Dim writeStream As New MstsUniWriter()
        ' These are the same header characters the readers are opened with.
        writeStream.WriteHeader("s"c, "1"c)
        writeStream.WriteParameter(shape)
        writeStream.WriteCrLf()
        writeStream.WriteToFile(fileName)
    End Sub

    Public Sub SaveBinary(Optional ByVal filename As String = "")
        If filename = "" Then filename = fFileName
        Dim writeStream As New MstsBinWriter()
        writeStream.WriteHeader("s"c, "1"c)
        writeStream.WriteParameter(shape)
        ' The payload is compressed before it is written, so it can be read back through the 'F'
        ' branch.
        writeStream.Compress()
        writeStream.WriteToFile(filename)
    End Sub

End Class
