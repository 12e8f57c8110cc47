' Reads the binary block format into the parameter classes, working on a MemoryStream copy of a
' whole file or byte array. Each block starts with a four-byte id, a four-byte length and a
' one-byte tag length followed by the tag. ReadStart decodes that header, and ReadEnd and IsAtEnd
' compare the position with the end that the length implies. Parameters drive the reading:
' ReadParameter hands control to the parameter, which calls back into ReadStart, the typed Read
' methods and ReadEnd. One of the Open methods must run first, because every read goes through the
' stream they create.
Imports System.IO

Public Class MstsBinReader
    Inherits MstsStreamReader
    Public Header As String
    ''' <summary>
    ''' Initialises the base class's token table, which ReadStart resolves ids against.
    ''' </summary>
    Sub New()
        fTokens.Initialise()
        Me.Header = ""
    End Sub

    Public Function Read() As Integer
        Return basestream.ReadByte
    End Function

    ''' <summary>
    ''' Reads one byte and steps back, so the position is unchanged. At the end of the stream
    ''' ReadByte gives -1 and nothing moves.
    ''' </summary>
    Public Overrides Function Peek() As Integer
        Dim result As Integer
        result = basestream.ReadByte
        If result > -1 Then basestream.Position -= 1
        Return result
    End Function

    ''' <summary>
    ''' True only when the position is exactly at the block end: the start offset, plus the 8 bytes
    ''' of id and length, plus the length. A block at offset 20 with length 6 ends at 34, and a
    ''' position past 34 also gives False.
    ''' </summary>
    Public Overrides Function ReadEnd(ByVal token As MstsToken) As Boolean
        Return (basestream.Position = token.Offset + token.Length + 8)
    End Function

    ''' <summary>
    ''' The stream end is an extra stop, so a loop over children also ends when an error handler has
    ''' moved the position past the end.
    ''' </summary>
    Public Overrides Function IsAtEnd(ByVal token As MstsToken) As Boolean
        Return ((basestream.Position = token.Offset + token.Length + 8) Or (Me.Position >= basestream.Length))
    End Function

    ''' <summary>
    ''' Four bytes are read in BitConverter order. If the read comes up short, the missing bytes
    ''' stay zero instead of causing a failure.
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
    Private Function GetFloat() As Single
        Dim bytes(3) As Byte
        basestream.Read(bytes, 0, 4)
        Return BitConverter.ToSingle(bytes, 0)
    End Function

    Public Overrides Function ReadStart() As MstsToken
        ' startPos is the offset of the id itself, which is what ReadEnd and IsAtEnd add the
        ' length and 8 to.
        Dim startPos As UInteger = CUInt(basestream.Position)
        Dim id, offset As UInteger
        id = GetUint()
        ' The second field is the block length, counted from after these 8 bytes.
        offset = GetUint()
        ' The tag length is a character count, and ReadUnicode takes two bytes per character, so a
        ' count of 3 consumes 6 bytes.
        Dim len As Integer = Read()
        Dim tag As String = ""
        If len > 0 Then tag = ReadUnicode(len)
        Return fTokens.GetTokenById(id, startPos, offset, tag)
    End Function

    ''' <summary>
    ''' Reads a header and then restores the position, so the parameter that takes over reads the
    ''' same header again through ReadStart.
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
    ''' Each character is built from the first byte of a two-byte pair through Chr, and the second
    ''' byte is discarded.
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

    Public Overrides Sub ReadDword(ByVal aDword As MstsDword)
        aDword.value = GetUint()
    End Sub

    ''' <summary>
    ''' At the end of the stream Read gives -1, and CByte throws on it.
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
    ''' The prefix is a two-byte character count, not a byte count, so a count of 4 reads 8 bytes.
    ''' </summary>
    Public Overrides Sub ReadString(ByVal aString As MstsString)
        Dim bytes(1) As Byte
        basestream.Read(bytes, 0, 2)
        Dim Len As UShort = BitConverter.ToUInt16(bytes, 0)
        aString.value = ReadUnicode(Len)
    End Sub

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
    ''' The file is read whole into memory, so CInt limits it to the Int32 range of bytes.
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
        ' Skips the first byte before the header. With fileType "-" no header is taken, and
        ' reading starts at byte 1.
        Me.Read()
        ' Header receives bytes 1 to 16 as ASCII characters.
        If fileType <> "-" Then Me.Header = ReadASCII(16)
        Me.SkipWhiteSpace()
    End Sub
    ''' <summary>
    ''' Unlike OpenRead, no byte is skipped first, and the 16 header bytes are passed over without
    ''' filling Header.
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
    ''' Starts at byte 2, skipping a two-byte prefix, and reads no header.
    ''' </summary>
    Public Sub OpenReadPackage(ByVal filename As String, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream
        basestream.Write(bytes, 0, bytes.Length)
        basestream.Position = 2
    End Sub


    ''' <summary>
    ''' The parameter reads its own header, content and end through this reader.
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
