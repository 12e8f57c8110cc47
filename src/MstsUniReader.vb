''' <summary>
''' Reads the UTF-16 text form from memory. A block is name [tag] ( content ), and token names come
''' from fTokens by name. Values are words or quoted strings between whitespace and brackets.
''' </summary>
Public Class MstsUniReader
    Inherits MstsStreamReader

    Sub New()
        fTokens.Initialise()
    End Sub

    ''' <summary>
    ''' The next character's code, or -1 at the end of the data.
    ''' </summary>
    Public Function Read() As Integer
        Dim low As Integer = basestream.ReadByte
        Dim high As Integer = basestream.ReadByte
        If high < 0 Then Return -1
        Return low + high * 256
    End Function

    Public Overrides Function Peek() As Integer
        Dim oldPos As Long = Me.Position
        Dim result As Integer = Read()
        Me.Position = oldPos
        Return result
    End Function

    Public Overrides Sub SkipWhiteSpace()
        Dim c As Integer = Peek()
        While c = 32 Or c = 9 Or c = 13 Or c = 10
            Me.Position += 2
            c = Peek()
        End While
    End Sub

    ''' <summary>
    ''' A word ends at whitespace, at a bracket or at the end of the data.
    ''' </summary>
    Private Function ReadWord() As String
        SkipWhiteSpace()
        Dim result As New System.Text.StringBuilder
        Dim c As Integer = Peek()
        While c > -1 And c <> 32 And c <> 9 And c <> 13 And c <> 10 And c <> 40 And c <> 41
            result.Append(ChrW(c))
            Me.Position += 2
            c = Peek()
        End While
        Return result.ToString
    End Function

    ''' <summary>
    ''' A word, or a quoted string in which \" stands for a quote. Quoted strings joined by +, as
    ''' in "a" + "b", are one string.
    ''' </summary>
    Private Function ReadText() As String
        SkipWhiteSpace()
        If Peek() <> 34 Then Return ReadWord()
        Dim result As New System.Text.StringBuilder
        Do
            Me.Position += 2
            Dim c As Integer = Read()
            While c <> 34 And c > -1
                If c = 92 And Peek() = 34 Then c = Read()
                result.Append(ChrW(c))
                c = Read()
            End While
            SkipWhiteSpace()
            If Peek() <> 43 Then Exit Do
            Me.Position += 2
            SkipWhiteSpace()
        Loop While Peek() = 34
        Return result.ToString
    End Function

    ''' <summary>
    ''' Reads through the opening bracket. A name the token table does not know keeps the spelling
    ''' read, so that a message can name it.
    ''' </summary>
    Public Overrides Function ReadStart() As MstsToken
        Dim name As String = ReadWord()
        Dim tag As String = ""
        SkipWhiteSpace()
        If Peek() <> 40 Then tag = ReadText()
        SkipWhiteSpace()
        If Peek() = 40 Then Me.Position += 2
        Dim result As MstsToken = fTokens.GetTokenByName(name, tag)
        If result.Name = "?" Then result = New MstsToken(name, tag, 0)
        Return result
    End Function

    Public Overrides Function PeekStart() As MstsToken
        Dim result As MstsToken
        ' The position is restored so the parameter can read the same start again.
        Dim oldPos As Long = Me.Position
        result = ReadStart()
        Me.Position = oldPos
        Return result
    End Function

    ''' <summary>
    ''' Consumes the closing bracket. Past the end of the data, where a parse error has already
    ''' been recorded and has moved the position, the block counts as ended.
    ''' </summary>
    Public Overrides Function ReadEnd(ByVal token As MstsToken) As Boolean
        If Me.Position > basestream.Length Then Return True
        SkipWhiteSpace()
        If Peek() <> 41 Then Return False
        Me.Position += 2
        Return True
    End Function

    ''' <summary>
    ''' True at the closing bracket or at the end of the data, so loops stop after a parse error.
    ''' </summary>
    Public Overrides Function IsAtEnd(ByVal token As MstsToken) As Boolean
        SkipWhiteSpace()
        Dim c As Integer = Peek()
        Return c = 41 Or c = -1
    End Function

    ''' <summary>
    ''' Skips the rest of a block, nested blocks and quoted strings included, up to its closing
    ''' bracket, which ReadEnd then consumes.
    ''' </summary>
    Public Overrides Sub SkipBlock()
        Dim depth As Integer = 0
        Dim c As Integer = Peek()
        While c > -1 And Not (c = 41 And depth = 0)
            If c = 34 Then
                ReadText()
            Else
                If c = 40 Then depth += 1
                If c = 41 Then depth -= 1
                Me.Position += 2
            End If
            c = Peek()
        End While
    End Sub

    Public Overrides Sub ReadDword(ByVal aDword As MstsDword)
        aDword.Parse(ReadWord())
    End Sub

    Public Overrides Sub ReadByte(ByVal aByte As MstsByte)
        aByte.Parse(ReadWord())
    End Sub

    Public Overrides Sub ReadUint(ByVal aUint As MstsUint)
        aUint.value = UInteger.Parse(ReadWord())
    End Sub

    Public Overrides Sub ReadSint(ByVal aSint As MstsSint)
        aSint.value = Integer.Parse(ReadWord())
    End Sub

    Public Overrides Sub ReadFloat(ByVal aFloat As MstsFloat)
        aFloat.value = Single.Parse(ReadWord(), Globalization.CultureInfo.InvariantCulture)
    End Sub

    Public Overrides Sub ReadString(ByVal aString As MstsString)
        aString.value = ReadText()
    End Sub

    Public Overrides Sub OpenRead(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char)
        OpenReadBytes(filename, fileType, fileVer, IO.File.ReadAllBytes(filename))
    End Sub

    ''' <summary>
    ''' The bytes are a whole file: the FF FE mark is skipped and, unless the type is "-", the
    ''' header line after it, which is not checked.
    ''' </summary>
    Public Overrides Sub OpenReadBytes(ByVal filename As String, ByVal fileType As Char, ByVal fileVer As Char, ByVal bytes() As Byte)
        fFileName = filename
        basestream = New IO.MemoryStream(bytes)
        basestream.Position = 2
        If fileType <> "-" Then
            Dim c As Integer = Read()
            While c <> 10 And c > -1
                c = Read()
            End While
        End If
    End Sub

End Class
