' Builds the binary block format in a MemoryStream and then saves it, optionally compressed.
' WriteHeader must come first because it creates the stream. WriteParameter then lets each
' parameter call WriteStart, its typed Write methods and WriteEnd in turn. WriteStart leaves the
' length field zero and records the block's offset on the token, and WriteEnd goes back to fill
' the length in once the content is known, so the two must be paired on the same token. Compress
' or CompressPackage rewrite the buffer before WriteToFile copies it to disk.
Imports System.IO

Public Class MstsBinWriter
    Inherits MstsStreamWriter

    Sub New()
        'Setup the tTokens table
        MyBase.New()
        ' WriteStart takes the ids it writes from this table, looked up by name, not from the
        ' token's own id.
        fTokens = New Tokens
        fTokens.Initialise()
    End Sub

    ''' <summary>
    ''' The length counts everything after the id and length fields, tag included. A block started
    ''' at offset 100 with no tag and one Uint ends at 113, which gives 113 - 100 - 8 = 5;
    ''' MstsBinReader.ReadEnd turns that back into 113.
    ''' </summary>
    Public Overrides Sub WriteEnd(ByVal token As MstsToken, ByVal indent As Byte, ByVal hasContent As Boolean)
        Dim pos As Long
        Dim lengte() As Byte
        Dim len As UInteger
        'Doorgeven van het aantal ingevulde items aan de stream
        pos = Me.Position
        len = CUInt(Me.Position - token.Offset - 8)
        token.Length = len
        ' Offset + 4 is the length placeholder that WriteStart wrote.
        Me.Position = token.Offset + 4
        lengte = BitConverter.GetBytes(len)
        basestream.Write(lengte, 0, 4)
        'Terugsprongen naar de oude positie voor verder schrijven
        Me.Position = pos
    End Sub

    Public Overrides Sub WriteStart(ByVal token As MstsToken, ByVal indent As Byte, ByVal hasContent As Boolean)
        ' WriteEnd needs this offset to find the placeholder, and nested blocks each keep their
        ' own offset on their own token.
        token.Offset = Me.Position
        Dim tp() As Byte = BitConverter.GetBytes(fTokens.GetTokenByName(token.Name, "").ID)
        Dim lp() As Byte = {&H0, &H0, &H0, &H0}
        basestream.Write(tp, 0, 4)
        basestream.Write(lp, 0, 4)
        ' A tag longer than 255 characters makes CByte throw.
        basestream.WriteByte(CByte(token.Tag.Length))
        ' An empty tag writes only the zero length byte.
        If token.Tag <> "" Then WriteUnicode(token.Tag)
    End Sub

    Sub Write(ByVal data As Integer)
        basestream.WriteByte(CByte(data))
    End Sub

    ''' <summary>
    ''' Writes two bytes per character: the value from Asc, then a zero. This is the layout the
    ''' readers' ReadUnicode expects. An Asc value above 255 makes CByte in Write throw.
    ''' </summary>
    Sub WriteUnicode(ByVal text As String)
        Dim index As Integer
        For index = 0 To text.Length - 1
            Write(Asc(text(index)))
            Write(0)
        Next
    End Sub

    Sub WriteAscii(ByVal text As String)
        Dim index As Integer
        For index = 0 To text.Length - 1
            Write(Asc(text(index)))
        Next
    End Sub

    Public Overrides Sub WriteDword(ByVal dword As MstsDword)
        Dim bytes() As Byte = BitConverter.GetBytes(dword.value)
        basestream.Write(bytes, 0, 4)
    End Sub

    Public Overrides Sub WriteByte(ByVal bytes As MstsByte)
        Write(bytes.value)
    End Sub

    Public Overrides Sub WriteUint(ByVal uint As MstsUint)
        Dim bytes() As Byte = BitConverter.GetBytes(uint.value)
        basestream.Write(bytes, 0, 4)
    End Sub

    ''' <summary>
    ''' Writes the same bytes as WriteUint, so a cleared value goes out as its stored 0.
    ''' </summary>
    Public Overrides Sub WriteEmptyUint(ByVal uint As MstsUint)
        Dim bytes() As Byte = BitConverter.GetBytes(uint.value)
        basestream.Write(bytes, 0, 4)
    End Sub

    Public Overrides Sub WriteSint(ByVal sint As MstsSint)
        Dim bytes() As Byte = BitConverter.GetBytes(sint.value)
        basestream.Write(bytes, 0, 4)
    End Sub

    Public Overrides Sub WriteFloat(ByVal float As MstsFloat)
        Dim bytes() As Byte = BitConverter.GetBytes(float.value)
        basestream.Write(bytes, 0, 4)
    End Sub

    Public Overrides Sub WriteString(ByVal str As MstsString)
        ' The prefix is the character count in two bytes, matching MstsBinReader.ReadString. More
        ' than 65535 characters makes CUShort throw.
        Dim len() As Byte = BitConverter.GetBytes(CUShort(str.value.Length))
        basestream.Write(len, 0, 2)
        WriteUnicode(str.ToString)
    End Sub

    ''' <summary>
    ''' Replaces any existing buffer, as WriteHeader does, and starts it with CR LF only.
    ''' </summary>
    Public Sub writeProfileHeader()
        Me.basestream = New MemoryStream
        Me.Write(&HD) : Me.Write(&HA)
    End Sub

    Public Overrides Sub WriteHeader(ByVal fileType As Char, ByVal fileVer As Char)
        Me.basestream = New MemoryStream
        If fileType <> "-" Then
            ' With a one-character type and version this is 30 bytes. The first 16 of them are
            ' what Compress keeps uncompressed and what the readers skip or read as Header.
            WriteAscii("SIMISA@@@@@@@@@@JINX0" & fileType & fileVer & "b______")
        End If
        'Voeg CrLf toe 
        Me.Write(&HD) : Me.Write(&HA)
    End Sub
    Public Overrides Sub WriteParameter(ByVal parm As MstsParameter)
        parm.WriteToStream(Me, 0)
    End Sub

    ''' <summary>
    ''' Copies the whole buffer, compressed or not, over any existing file. The buffer is closed
    ''' afterwards, so this writer cannot be written to again.
    ''' </summary>
    Public Overrides Sub WriteToFile(ByVal filename As String)
        Dim buffer() As Byte
        basestream.Flush()
        ' Rewinding here means Compress, which leaves the position inside the header, can run
        ' directly before this.
        basestream.Position = 0
        ReDim buffer(CInt(basestream.Length - 1))
        basestream.Read(buffer, 0, CInt(basestream.Length))
        basestream.Close()
        Dim writeStream As New System.IO.FileStream(filename, FileMode.Create, FileAccess.Write)
        writeStream.Write(buffer, 0, buffer.Length)
        writeStream.Flush()
        writeStream.Close()
        Me.Close()
    End Sub

    Public Overrides Sub Compress()
        'compress stream
        Dim outputHeaders(15) As Byte
        Dim outputBytes(), compressedBytes() As Byte
        Dim outputLen As UInteger
        ' Bytes 0 to 15 stay uncompressed, and everything from byte 16 on is compressed. A stream
        ' shorter than 16 bytes fails at the ReDim below.
        Me.basestream.Position = 0
        Me.basestream.Read(outputHeaders, 0, 16)
        Me.basestream.Position = 16
        ReDim outputBytes(CInt(basestream.Length - 17))
        Me.basestream.Read(outputBytes, 0, CInt(Me.basestream.Length - 16))
        ' outputLen is the length before compression; it ends up in bytes 8 to 11 of the header.
        outputLen = CUInt(outputBytes.Length)
        Dim compressor As Zlib = New Zlib
        compressor.CompressBytes(outputBytes, Nothing)
        Me.basestream = New MemoryStream
        Me.basestream.Write(outputHeaders, 0, 16)
        Me.basestream.Write(outputBytes, 0, outputBytes.Length)

        'add F to ascii header
        Me.basestream.Position = 7
        Me.basestream.WriteByte(CByte(&H46))
        ' The uncompressed length is written at bytes 8 to 11, replacing that part of the ASCII
        ' header, and the position is left at 12.
        compressedBytes = BitConverter.GetBytes(outputLen)
        Me.basestream.Write(compressedBytes, 0, 4)
    End Sub

    ''' <summary>
    ''' Compresses the whole buffer, header included. The result is prefixed with 0x00, 0xFD and the
    ''' four-byte uncompressed length.
    ''' </summary>
    Sub CompressPackage()
        Dim compressedBytes() As Byte, cmpLen As UInteger
        Me.basestream.Position = 0
        Dim outputBytes(CInt(basestream.Length - 1)) As Byte
        Me.basestream.Read(outputBytes, 0, CInt(Me.basestream.Length - 0))
        cmpLen = CUInt(outputBytes.Length)
        Dim compressor As Zlib = New Zlib
        compressor.CompressBytes(outputBytes, Nothing)
        Me.basestream = New MemoryStream
        Me.basestream.WriteByte(CByte(0))
        Me.basestream.WriteByte(CByte(&HFD))
        compressedBytes = BitConverter.GetBytes(cmpLen)
        Me.basestream.Write(compressedBytes, 0, 4)
        Me.basestream.Write(outputBytes, 0, outputBytes.Length)
    End Sub
End Class
