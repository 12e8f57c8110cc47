' Reads the same block layout as MstsBinReader (id, length, tag, then typed values) from a
' MemoryStream copy of a file or byte array. Unlike MstsBinReader, it resolves ids with its own
' fixed table in getTokenByid instead of a shared token table. String values also differ: their
' prefix is a four-byte byte count rather than a two-byte character count. Control flows the same
' way: an Open method sets up the stream, ReadParameter hands over to the parameter, and the
' parameter calls ReadStart, the typed reads and ReadEnd back on this reader.
Imports System.IO

Public Class MstsDppReader
    Inherits MstsStreamReader
    Public Header As String
    ''' <summary>
    ''' No token table is initialised here, because getTokenByid needs none.
    ''' </summary>
    Sub New()
        Me.Header = ""
    End Sub

    ''' <summary>
    ''' Returns -1 at the end of the stream instead of throwing, so callers see the end of data as
    ''' -1.
    ''' </summary>
    Public Function Read() As Integer
        Return basestream.ReadByte
    End Function

    ''' <summary>
    ''' A one-byte look-ahead: the position is put back only when a byte was actually read.
    ''' </summary>
    Public Overrides Function Peek() As Integer
        Dim result As Integer
        result = basestream.ReadByte
        If result > -1 Then basestream.Position -= 1
        Return result
    End Function

    ''' <summary>
    ''' A block ends at its id offset plus the 8 header bytes plus its length, and only an exact
    ''' match counts.
    ''' </summary>
    Public Overrides Function ReadEnd(ByVal token As MstsToken) As Boolean
        Return (basestream.Position = token.Offset + token.Length + 8)
    End Function

    ''' <summary>
    ''' Also true at or past the stream end. This stops child loops after a parse error has moved
    ''' the position beyond the data.
    ''' </summary>
    Public Overrides Function IsAtEnd(ByVal token As MstsToken) As Boolean
        Return ((basestream.Position = token.Offset + token.Length + 8) Or (Me.Position >= basestream.Length))
    End Function

    ''' <summary>
    ''' If the read comes up short at the end of the data, the missing bytes stay zero instead of
    ''' causing a failure.
    ''' </summary>
    Private Function GetUint() As UInteger
        Dim bytes(3) As Byte
        basestream.Read(bytes, 0, 4)
        Return BitConverter.ToUInt32(bytes, 0)
    End Function
    Private Function GetSint() As Integer
        Dim bytes(3) As Byte
        basestream.Read(bytes, 0, 4)
        Return BitConverter.ToInt32(bytes, 0)
    End Function
    ''' <summary>
    ''' The four bytes are reinterpreted as a single-precision float in BitConverter's byte order.
    ''' </summary>
    Private Function GetFloat() As Single
        Dim bytes(3) As Byte
        basestream.Read(bytes, 0, 4)
        Return BitConverter.ToSingle(bytes, 0)
    End Function

    Public Overrides Function ReadStart() As MstsToken
        ' This is the id's own offset, not the offset after the header, so it matches what ReadEnd
        ' adds to.
        Dim startPos As UInteger = CUInt(basestream.Position)
        Dim id, offset As UInteger
        id = GetUint()
        offset = GetUint()
        Dim len As Integer = Read()
        Dim tag As String = ""
        If len > 0 Then tag = ReadUnicode(len)
        ' The second four-byte field goes in as the token's length, and startPos goes in as its
        ' offset.
        Return getTokenByid(id, startPos, offset, tag)
    End Function

    ''' <summary>
    ''' Maps ids 1 to 63 to fixed names; for example, id 13 gives "profile". Any other id gives a
    ''' token with an empty name and id 0, which fails the name check in
    ''' MstsParameter.ReadFromStream for any named parameter.
    ''' </summary>
    Public Function getTokenByid(ByVal id As UInteger, ByVal offset As UInteger, ByVal len As UInteger, ByVal tag As String) As MstsToken
        ' This default covers unlisted ids, and the offset and length still pass through, so
        ' ReadEnd can find the end of the block.
        Dim result As MstsToken = New MstsToken("", tag, 0, offset, len)
        Select Case id
            Case 1
                result = New MstsToken("package", tag, id, offset, len)
            Case 2
                result = New MstsToken("head", tag, id, offset, len)
            Case 3
                result = New MstsToken("id", tag, id, offset, len)
            Case 4
                result = New MstsToken("title", tag, id, offset, len)
            Case 5
                result = New MstsToken("email", tag, id, offset, len)
            Case 6
                result = New MstsToken("key", tag, id, offset, len)
            Case 7
                result = New MstsToken("support", tag, id, offset, len)
            Case 8
                result = New MstsToken("gauge", tag, id, offset, len)
            Case 9
                result = New MstsToken("unknown9", tag, id, offset, len)
            Case 10
                result = New MstsToken("cert", tag, id, offset, len)
            Case 11
                result = New MstsToken("unknown2", tag, id, offset, len)
            Case 12
                result = New MstsToken("profiles", tag, id, offset, len)
            Case 13
                result = New MstsToken("profile", tag, id, offset, len)
            Case 14
                result = New MstsToken("inherits", tag, id, offset, len)
            Case 15
                result = New MstsToken("materials", tag, id, offset, len)
            Case 16
                result = New MstsToken("parts", tag, id, offset, len)
            Case 17
                result = New MstsToken("detail_levels", tag, id, offset, len)
            Case 18
                result = New MstsToken("material", tag, id, offset, len)
            Case 19
                result = New MstsToken("shader", tag, id, offset, len)
            Case 20
                result = New MstsToken("filter", tag, id, offset, len)
            Case 21
                result = New MstsToken("image", tag, id, offset, len)
            Case 22
                result = New MstsToken("lightingidx", tag, id, offset, len)
            Case 23
                result = New MstsToken("atm", tag, id, offset, len)
            Case 24
                result = New MstsToken("zbm", tag, id, offset, len)
            Case 25
                result = New MstsToken("mipmaplodbias", tag, id, offset, len)
            Case 26
                result = New MstsToken("part", tag, id, offset, len)
            Case 27
                result = New MstsToken("unknown27", tag, id, offset, len)
            Case 28
                result = New MstsToken("unknown28", tag, id, offset, len)
            Case 29
                result = New MstsToken("extrusions", tag, id, offset, len)
            Case 30
                result = New MstsToken("extrusion", tag, id, offset, len)
            Case 31
                result = New MstsToken("break", tag, id, offset, len)
            Case 32
                result = New MstsToken("unknown32", tag, id, offset, len)
            Case 33
                result = New MstsToken("unknown33", tag, id, offset, len)
            Case 34
                result = New MstsToken("unknown34", tag, id, offset, len)
            Case 35
                result = New MstsToken("max_seg_len", tag, id, offset, len)
            Case 36
                result = New MstsToken("unknown36", tag, id, offset, len)
            Case 37
                result = New MstsToken("unknown37", tag, id, offset, len)
            Case 38
                result = New MstsToken("uscale", tag, id, offset, len)
            Case 39
                result = New MstsToken("vscale", tag, id, offset, len)
            Case 40
                result = New MstsToken("clear_vertices", tag, id, offset, len)
            Case 41
                result = New MstsToken("unknown41", tag, id, offset, len)
            Case 42
                result = New MstsToken("vertices", tag, id, offset, len)
            Case 43
                result = New MstsToken("vertex", tag, id, offset, len)
            Case 44
                result = New MstsToken("point", tag, id, offset, len)
            Case 45
                result = New MstsToken("uv_Point", tag, id, offset, len)
            Case 46
                result = New MstsToken("unknown46", tag, id, offset, len)
            Case 47
                result = New MstsToken("unknown47", tag, id, offset, len)
            Case 48
                result = New MstsToken("unknown48", tag, id, offset, len)
            Case 49
                result = New MstsToken("unknown49", tag, id, offset, len)
            Case 50
                result = New MstsToken("unknown50", tag, id, offset, len)
            Case 51
                result = New MstsToken("objects", tag, id, offset, len)
            Case 52
                result = New MstsToken("object", tag, id, offset, len)
            Case 53
                result = New MstsToken("parent", tag, id, offset, len)
            Case 54
                result = New MstsToken("unknown54", tag, id, offset, len)
            Case 55
                result = New MstsToken("origin", tag, id, offset, len)
            Case 56
                result = New MstsToken("draw_parts", tag, id, offset, len)
            Case 57
                result = New MstsToken("draw_part", tag, id, offset, len)
            Case 58
                result = New MstsToken("detail_level", tag, id, offset, len)
            Case 59
                result = New MstsToken("distance", tag, id, offset, len)
            Case 60
                result = New MstsToken("quality", tag, id, offset, len)
            Case 61
                result = New MstsToken("unknown61", tag, id, offset, len)
            Case 62
                result = New MstsToken("unknown62", tag, id, offset, len)
            Case 63
                result = New MstsToken("unknown63", tag, id, offset, len)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Restores the position after reading the header, so the next ReadStart sees the same block.
    ''' This lets a caller choose a parameter by name before reading it.
    ''' </summary>
    Public Overrides Function PeekStart() As MstsToken
        Dim result As MstsToken
        Dim oldPos As Long = Me.Position
        result = ReadStart()
        Me.Position = oldPos
        Return result
    End Function

    Private Function ReadASCII(ByVal len As Integer) As String
        Dim index As Integer
        Dim result As String = ""
        For index = 0 To len - 1
            result = result & Chr(Me.Read)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each character is one byte passed through Chr, and the second byte of its pair is skipped.
    ''' len counts characters, so len 5 reads 10 bytes.
    ''' </summary>
    Public Function ReadUnicode(ByVal len As Integer) As String
        Dim index As Integer
        Dim result As String = ""
        For index = 0 To len - 1
            result = result & Chr(Me.Read)
            Me.Read()
        Next
        Return result
    End Function

    Public Overrides Sub SkipBlock()

    End Sub

    ''' <summary>
    ''' A Dword is read exactly like a Uint, as four raw bytes.
    ''' </summary>
    Public Overrides Sub ReadDword(ByVal aDword As MstsDword)
        aDword.value = GetUint()
    End Sub

    ''' <summary>
    ''' At the end of the stream Read returns -1, and CByte throws on it.
    ''' </summary>
    Public Overrides Sub ReadByte(ByVal aByte As MstsByte)
        aByte.value = CByte(Me.Read)
    End Sub
    Public Overrides Sub ReadUint(ByVal aUint As MstsUint)
        aUint.value = GetUint()
    End Sub

    Public Overrides Sub ReadSint(ByVal aSint As MstsSint)
        aSint.value = GetSint()
    End Sub

    Public Overrides Sub ReadFloat(ByVal aFloat As MstsFloat)
        aFloat.value = GetFloat()
    End Sub

    ''' <summary>
    ''' The prefix is a byte count, halved into characters for ReadUnicode, so 10 gives 5
    ''' characters. The division yields a Double that CInt rounds to even, so 7 gives 4 and 9 also
    ''' gives 4.
    ''' </summary>
    Public Overrides Sub ReadString(ByVal aString As MstsString)
        Dim bytes(3) As Byte
        basestream.Read(bytes, 0, 4)
        Dim byteLen As UInteger = BitConverter.ToUInt32(bytes, 0)
        aString.value = ReadUnicode(CInt(byteLen / 2))
    End Sub

    ''' <summary>
    ''' Always True, whatever comes next in the stream.
    ''' </summary>
    Public Function IsUint() As Boolean
        Return True
    End Function

    Public Overrides Function IsFloat() As Boolean
        Return True
    End Function

    Public Sub WriteCrLf()
        Write(&HD) : Write(&HA)
    End Sub

    Public Sub WriteIndent(ByVal indent As Byte)
        Dim index As Integer
        For index = 1 To indent
            Write(&H9)
        Next
    End Sub
    ''' <summary>
    ''' The file is copied whole into memory first, so later seeks and PeekStart never touch the
    ''' file.
    ''' </summary>
    Public Overrides Sub OpenRead(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char)
        fFileName = filename

        'load stream with file
        Dim ReadStream As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        basestream = New MemoryStream
        Dim buffer() As Byte
        ReDim buffer(CInt(ReadStream.Length - 1))
        ReadStream.Read(buffer, 0, CInt(ReadStream.Length))
        ReadStream.Close()
        basestream.Write(buffer, 0, buffer.Length)
        basestream.Position = 0
        ' One byte is skipped before the 16-byte ASCII header. With fileType "-", Header stays
        ' empty and reading starts at byte 1.
        Me.Read()
        If fileType <> "-" Then Me.Header = ReadASCII(16)
        Me.SkipWhiteSpace()
    End Sub
    ''' <summary>
    ''' Starts after the 16 header bytes for a typed file and at byte 0 for "-". Header is not
    ''' filled in either case.
    ''' </summary>
    Public Overrides Sub OpenReadBytes(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char, ByVal bytes() As Byte)
        fFileName = filename

        'load stream with bytes
        basestream = New MemoryStream
        basestream.Write(bytes, 0, bytes.Length)
        basestream.Position = 0
        If fileType <> "-" Then basestream.Position = 16
    End Sub

    ''' <summary>
    ''' Starts at byte 2 and reads no header.
    ''' </summary>
    Public Sub OpenReadPackage(ByVal filename As String, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream
        basestream.Write(bytes, 0, bytes.Length)
        basestream.Position = 2
    End Sub

    ''' <summary>
    ''' Starts at byte 0 and skips nothing, unlike OpenReadPackage.
    ''' </summary>
    Public Sub OpenReadDpp(ByVal filename As String, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream
        basestream.Write(bytes, 0, bytes.Length)
        basestream.Position = 0
    End Sub

    ''' <summary>
    ''' Control passes to the parameter, which reads its header, content and end by calling back
    ''' into this reader.
    ''' </summary>
    Public Overrides Sub ReadParameter(ByVal token As MstsToken, ByVal parm As MstsParameter)
        parm.ReadFromStream(token, Me)
    End Sub
    Public Overrides Sub closeRead()
        Me.Close()
    End Sub

    Public Overrides Sub SkipWhiteSpace()

    End Sub

End Class
