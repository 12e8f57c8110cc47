''' <summary>
''' Writes the UTF-16 text form into an in-memory stream. Blocks with nested blocks take a line
''' each, indented by tabs; blocks without stay on one line, name ( value value ).
''' </summary>
Public Class MstsUniWriter
    Inherits MstsStreamWriter
    ''' <summary>
    ''' True while nothing has been written on the current line.
    ''' </summary>
    Private fLineStart As Boolean = True
    ''' <summary>
    ''' The indent of the content being written, for a value that follows a nested block.
    ''' </summary>
    Private fIndent As Byte = 0

    Private Sub WriteText(ByVal text As String)
        Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(text)
        basestream.Write(bytes, 0, bytes.Length)
        fLineStart = False
    End Sub

    Private Sub WriteValue(ByVal text As String)
        If fLineStart Then WriteText(New String(vbTab, fIndent))
        WriteText(" " & text)
    End Sub

    Public Sub WriteCrLf()
        WriteText(vbCrLf)
        fLineStart = True
    End Sub

    ''' <summary>
    ''' Text that is empty or holds whitespace, a bracket or a quote is quoted, a quote inside it
    ''' written as \".
    ''' </summary>
    Private Function Quoted(ByVal text As String) As String
        If text <> "" And text.IndexOfAny((" ()""" & vbTab & vbCrLf).ToCharArray) < 0 Then Return text
        Return """" & text.Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' A fresh stream starts with the FF FE mark, then the header line unless the type is "-".
    ''' </summary>
    Public Overrides Sub WriteHeader(ByVal fileType As Char, ByVal fileVer As Char)
        basestream = New IO.MemoryStream
        WriteText(ChrW(&HFEFF))
        If fileType <> "-" Then WriteText("SIMISA@@@@@@@@@@JINX0" & fileType & fileVer & "t______")
        WriteCrLf()
    End Sub

    Public Overrides Sub WriteStart(ByVal token As MstsToken, ByVal indent As Byte, ByVal hasContent As Boolean)
        If Not fLineStart Then WriteCrLf()
        WriteText(New String(vbTab, indent) & token.Name)
        If token.Tag <> "" Then WriteText(" " & Quoted(token.Tag))
        WriteText(" (")
        fIndent = indent + 1
    End Sub

    Public Overrides Sub WriteEnd(ByVal token As MstsToken, ByVal indent As Byte, ByVal hasContent As Boolean)
        If hasContent And Not fLineStart Then WriteCrLf()
        If fLineStart Then
            WriteText(New String(vbTab, indent) & ")")
        Else
            WriteText(" )")
        End If
        WriteCrLf()
        fIndent = indent
    End Sub

    Public Overrides Sub WriteDword(ByVal dword As MstsDword)
        WriteValue(dword.ToString)
    End Sub

    Public Overrides Sub WriteByte(ByVal bytes As MstsByte)
        WriteValue(bytes.ToString)
    End Sub

    Public Overrides Sub WriteUint(ByVal uint As MstsUint)
        WriteValue(uint.ToString)
    End Sub

    ''' <summary>
    ''' The text form leaves an empty value out.
    ''' </summary>
    Public Overrides Sub WriteEmptyUint(ByVal uint As MstsUint)
    End Sub

    Public Overrides Sub WriteSint(ByVal sint As MstsSint)
        WriteValue(sint.ToString)
    End Sub

    Public Overrides Sub WriteFloat(ByVal float As MstsFloat)
        WriteValue(float.value.ToString("R", Globalization.CultureInfo.InvariantCulture))
    End Sub

    Public Overrides Sub WriteString(ByVal str As MstsString)
        WriteValue(Quoted(str.value))
    End Sub

End Class
