' Reads the binary token format of certificate data from an in-memory copy. Each token starts with
' an id, a length and a short unicode tag; ReadStart turns that header into an MstsToken through
' fTokens. ReadEnd and IsAtEnd use the token's offset and length to find where it stops. One of
' the Open methods must load the data before any read.
Imports System.IO
Public Class DynCertReader
    Inherits MstsStreamReader
    Public Header As String = ""

    Public Sub New()
        ' The inherited token table is cleared so that only the four certificate tags are known.
        fTokens.Clear()
        fTokens.Add("cert", 1)
        fTokens.Add("key", 0)
        fTokens.Add("owner", 0)
        fTokens.Add("email", 0)
    End Sub
    Public Function Read() As Integer
        Dim i As Integer
        i = basestream.ReadByte
        Return i
    End Function
    Public Overrides Function Peek() As Integer
        Dim i As Integer
        i = basestream.ReadByte
        Me.basestream.Position -= 1
        Return i
    End Function
    Public Overrides Function ReadEnd(ByVal token As MstsToken) As Boolean
        ' The 8 covers the two UInt32 header fields, so length counts from the tag-length byte
        ' onward; for example, a token at offset 40 with length 20 ends at 68.
        Return (basestream.Position = token.Offset + token.Length + 8)
    End Function
    Public Overrides Function IsAtEnd(ByVal token As MstsToken) As Boolean
        ' Reaching the end of the data also counts as the end, so a loop over children stops on
        ' truncated input.
        Return (basestream.Position = token.Offset + token.Length + 8) Or Position >= basestream.Length
    End Function
    Private Function GetUint() As UInt32
        Dim l(3) As Byte
        basestream.Read(l, 0, 4)
        Return BitConverter.ToUInt32(l, 0)
    End Function
    Private Function GetSint() As Integer
        Dim l(3) As Byte
        basestream.Read(l, 0, 4)
        Return BitConverter.ToInt32(l, 0)
    End Function
    Private Function GetFloat() As Single
        Dim l(3) As Byte
        basestream.Read(l, 0, 4)
        Return BitConverter.ToSingle(l, 0)
    End Function
    Public Overrides Function ReadStart() As MstsToken
        ' A token header is a UInt32 id, a UInt32 length, a one-byte tag length, then the
        ' tag in that many 2-byte characters.
        Dim offset As UInt32 = basestream.Position
        Dim tId As UInt32 = GetUint()
        Dim length As UInt32 = GetUint()
        Dim l As Integer = Read()
        Dim tag As String = ""
        If l > 0 Then tag = ReadUnicode(l)
        Return fTokens.GetTokenById(tId, offset, length, tag)
    End Function
    Public Overrides Function PeekStart() As MstsToken
        ' Restoring the position lets the caller inspect a token's name before handing the same
        ' token to ReadParameter.
        Dim oldpos As Long = Me.Position
        Dim token As MstsToken = Me.ReadStart()
        Me.Position = oldpos
        Return token
    End Function

    Private Function ReadASCII(ByVal len As Integer) As String
        Dim s As String = ""
        Dim intch As Integer
        For i As Integer = 0 To len - 1
            intch = Read()
            s &= Chr(intch)
        Next
        Return s
    End Function
    Public Function ReadUnicode(ByVal len As Integer) As String
        Dim s As String = ""
        Dim intch As Integer
        ' Each character is two bytes, of which only the first becomes the character, so bytes
        ' 0x61,0x00 give "a". At the end of the data the loop stops early and returns a shorter
        ' string.
        For i As Integer = 0 To len - 1
            If basestream.Position >= basestream.Length Then Return s
            intch = Read()
            s &= Chr(intch)
            Try
                Read()
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        Next
        Return s
    End Function
    Public Overrides Sub SkipBlock()
    End Sub
    Public Overrides Sub ReadDword(ByVal aDword As MstsDword)
        aDword.value = GetUint()
    End Sub
    Public Overrides Sub ReadByte(ByVal aByte As MstsByte)
        aByte.value = CByte(Read)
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
    Public Overrides Sub ReadString(ByVal aString As MstsString)
        Dim l(3) As Byte
        basestream.Read(l, 0, 4)
        ' A UInt32 count of characters precedes the text, so a count of 3 consumes 6 more bytes.
        Dim len As UInt32 = BitConverter.ToUInt32(l, 0)
        aString.value = ReadUnicode(CInt(len))
    End Sub

    Public Function IsUint() As Boolean
        Return True
    End Function
    Public Overrides Function IsFloat() As Boolean
        Return True
    End Function
    Sub WriteCrLf()
        Write(13)
        Write(10)
    End Sub
    Sub WriteIndent(ByVal indent As Byte)
        For i As Integer = 1 To indent
            Write(9)
        Next
    End Sub
    Public Overrides Sub OpenRead(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char)
        fFileName = filename
        ' open file
        Dim fstream As New FileStream(filename, FileMode.Open, FileAccess.Read)

        ' The whole file is copied into a memory stream and the file is closed at once, so later
        ' reads never touch the file.
        basestream = New MemoryStream
        Dim rdBytes(CInt(fstream.Length - 1)) As Byte
        fstream.Read(rdBytes, 0, CInt(fstream.Length))
        fstream.Close()
        basestream.Write(rdBytes, 0, rdBytes.Length)

        basestream.Position = 0

        Read() 'read line
        ' A fileType of "-" means no 16-character ASCII header; any other value reads one into
        ' Header after the first byte.
        If fileType <> "-" Then Header = ReadASCII(16)
        SkipWhiteSpace()
    End Sub
    Public Overrides Sub OpenReadBytes(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream

        basestream.Write(bytes, 0, bytes.Length)

        basestream.Position = 0
        ' As in OpenRead, any fileType but "-" skips a 16-byte header; certFile passes "-", so
        ' parsing starts at byte 0.
        If fileType <> "-" Then basestream.Position = 16

    End Sub
    Public Sub OpenReadPackage(ByVal filename As String, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream

        basestream.Write(bytes, 0, bytes.Length)

        ' Starts past the first two bytes of the package data.
        basestream.Position = 2

    End Sub
    Public Sub OpenReadDpp(ByVal filename As String, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New MemoryStream

        basestream.Write(bytes, 0, bytes.Length)

        basestream.Position = 0

    End Sub
    Public Overrides Sub ReadParameter(ByVal token As MstsToken, ByVal parm As MstsParameter)
        parm.ReadFromStream(token, Me)
    End Sub
    Public Overrides Sub closeRead()
        Close()
    End Sub
    ''' <summary>
    ''' Binary data has no whitespace, so a call between children has nothing to skip.
    ''' </summary>
    Public Overrides Sub SkipWhiteSpace()

    End Sub

End Class
