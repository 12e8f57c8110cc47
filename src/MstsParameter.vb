''' <summary>
''' Base of the single values held in a block. A value is null until one is given or read.
''' </summary>
Public MustInherit Class MstsValue
    ''' <summary>
    ''' Set by the named constructors; the binary readers and writers never read it.
    ''' </summary>
    Public Name As String
    ''' <summary>
    ''' True means no value has been given or read. The value setters and every valued constructor
    ''' except MstsFloat's set it to False.
    ''' </summary>
    Protected fNull As Boolean = True

    Public ReadOnly Property IsNull() As Boolean
        Get
            Return fNull
        End Get
    End Property

    Public MustOverride Sub Clear()

End Class

''' <summary>
''' One byte, whose text form is two lowercase hex digits, the same form Parse reads.
''' </summary>
Public Class MstsByte
    Inherits MstsValue
    Private fValue As Byte

    Public Sub New(ByVal aName As String)
        Name = aName
        Clear()
    End Sub

    ''' <summary>
    ''' The UInt32 argument is narrowed to Byte on assignment, so a value above 255 throws.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal value As UInt32)
        Name = aName
        fValue = value
        fNull = False
    End Sub

    Public Property value() As Byte
        Get
            Return fValue
        End Get
        Set(ByVal Value As Byte)
            fValue = Value
            fNull = False
        End Set
    End Property

    ''' <summary>
    ''' Reads hex with no prefix, so "1f" gives 31. Text that is not hex sets the value to 0 and
    ''' marks it null.
    ''' </summary>
    Public Sub Parse(ByVal str As String)
        Try
            fValue = Byte.Parse(str, Globalization.NumberStyles.HexNumber)
        Catch ex As Exception
            fValue = 0
            fNull = True
        End Try
    End Sub

    Public Overrides Sub Clear()
        fValue = 0
        fNull = True
    End Sub

    ''' <summary>
    ''' Hex gives uppercase digits with no padding, so 10 becomes "A", then "0A", then "0a".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim res As String = Hex(fValue)
        While res.Length < 2 : res = "0" + res : End While
        Return LCase(res)
    End Function

    ''' <summary>
    ''' Decimal form, so 10 gives "10".
    ''' </summary>
    Public Function ToValueString() As String
        Return fValue.ToString
    End Function

End Class

''' <summary>
''' A 32-bit value whose text form is eight lowercase hex digits.
''' </summary>
Public Class MstsDword
    Inherits MstsValue
    Private fValue As UInt32

    Public Sub New(ByVal aName As String)
        Name = aName
        Clear()
    End Sub

    Public Sub New(ByVal aName As String, ByVal value As UInt32)
        Name = aName
        fValue = value
        fNull = False
    End Sub

    Public Property value() As UInt32
        Get
            Return fValue
        End Get
        Set(ByVal Value As UInt32)
            fValue = Value
            fNull = False
        End Set
    End Property

    Public Overrides Sub Clear()
        fValue = 0
        fNull = True
    End Sub

    ''' <summary>
    ''' "ff" gives 255. Text that is not hex, or is too large for 32 bits, sets the value to 0 and
    ''' marks it null.
    ''' </summary>
    Public Sub Parse(ByVal str As String)
        Try
            fValue = UInt32.Parse(str, Globalization.NumberStyles.HexNumber)
        Catch ex As Exception
            fValue = 0
            fNull = True
        End Try
    End Sub

    ''' <summary>
    ''' Pads to eight digits, so 255 gives "000000ff".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim res As String = Hex(fValue)
        While res.Length < 8 : res = "0" + res : End While
        Return LCase(res)
    End Function

End Class

Public Class MstsFloat
    Inherits MstsValue
    Private fValue As Single

    ''' <summary>
    ''' Nothing assigned to a Single gives 0.
    ''' </summary>
    Public Sub New()
        fValue = Nothing
        fNull = True
    End Sub

    Public Sub New(ByVal aName As String)
        Name = aName
        fValue = Nothing
        fNull = True
    End Sub

    Public Sub New(ByVal aName As String, ByVal value As Single)
        Name = aName
        fValue = value
    End Sub

    Public Property value() As Single
        Get
            Return fValue
        End Get
        Set(ByVal Value As Single)
            fValue = Value
            fNull = False
        End Set
    End Property

    Public Sub Parse(ByVal text As String)
        Try
            ' The decimal separator is a point whatever the machine's culture, as in the files. A
            ' failed parse is swallowed and keeps the previous value and null flag.
            fValue = Single.Parse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub Clear()
        fValue = 0
        fNull = True
    End Sub

    Public Overrides Function ToString() As String
        ' Also formatted with the invariant culture.
        Return fValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>
''' An unsigned 32-bit value, written in decimal.
''' </summary>
Public Class MstsUint
    Inherits MstsValue
    Private fValue As UInt32

    ''' <summary>
    ''' With this constructor, Name stays Nothing.
    ''' </summary>
    Public Sub New()
        Clear()
    End Sub

    Public Sub New(ByVal aName As String)
        Name = aName
        Clear()
    End Sub

    Public Sub New(ByVal aName As String, ByVal value As UInt32)
        Name = aName
        fValue = value
        fNull = False
    End Sub

    Public Property value() As UInt32
        Get
            Return fValue
        End Get
        Set(ByVal Value As UInt32)
            fValue = Value
            fNull = False
        End Set
    End Property

    Public Overrides Sub Clear()
        fValue = 0
        fNull = True
    End Sub

    ''' <summary>
    ''' Decimal with no padding, so a cleared value prints "0", the same as a real 0; only IsNull
    ''' tells them apart.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return fValue.ToString
    End Function

End Class

''' <summary>
''' A signed 32-bit value, written in decimal.
''' </summary>
Public Class MstsSint
    Inherits MstsValue
    Private fValue As Int32

    Public Sub New()
        Clear()
    End Sub

    Public Sub New(ByVal aName As String, ByVal value As Int32)
        Name = aName
        fValue = value
        fNull = False
    End Sub

    Public Property value() As Int32
        Get
            Return fValue
        End Get
        Set(ByVal Value As Int32)
            fValue = Value
            fNull = False
        End Set
    End Property

    Public Overrides Sub Clear()
        fValue = 0
        fNull = True
    End Sub

    ''' <summary>
    ''' Decimal text, with a leading minus sign for negative values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return fValue.ToString
    End Function

End Class

''' <summary>
''' A text value. It starts empty rather than Nothing, so a writer can always measure it.
''' </summary>
Public Class MstsString
    Inherits MstsValue
    Private fValue As String = ""

    Public Sub New()
        Clear()
    End Sub

    Public Sub New(ByVal aName As String, ByVal value As String)
        Name = aName
        fValue = value
        fNull = False
    End Sub

    Public Property value() As String
        Get
            Return fValue
        End Get
        Set(ByVal Value As String)
            fValue = Value
            fNull = False
        End Set
    End Property

    Public Overrides Sub Clear()
        fValue = ""
        fNull = True
    End Sub

    ''' <summary>
    ''' Returns the stored text itself, which MstsBinWriter.WriteString writes after its length
    ''' prefix.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return fValue
    End Function

End Class

''' <summary>
''' Follows the same reading and writing path as MstsParameter, but its ReadFromStream takes no
''' token argument and builds its error text inline.
''' </summary>
Public MustInherit Class MstsParameterOld
    Private fToken As MstsToken
    Private fNull As Boolean = True
    Public MustOverride Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
    Public MustOverride Sub readcontentfromstream(ByVal stream As MstsStreamReader)
    Public MustOverride Function HasContent() As Boolean

    ' One of these three always. One is enough.
    Public Sub New(ByVal token As MstsToken)
        fToken = token
    End Sub
    Public Sub New(ByVal name As String)
        fToken = New MstsToken(name, "", 0)
    End Sub
    Public Sub New(ByVal name As String, ByVal tag As String)
        fToken = New MstsToken(name, tag, 0)
    End Sub

    ''' <summary>
    ''' Declared without a type, so it returns Object.
    ''' </summary>
    Public ReadOnly Property IsNull()
        Get
            Return fNull
        End Get
    End Property

    Public Sub SetPresent()
        fNull = False
    End Sub

    Public Sub SetAbsent()
        fNull = True
    End Sub

    ''' <summary>
    ''' Marks the parameter present before the name is checked, so a mismatch still leaves IsNull
    ''' False.
    ''' </summary>
    Public Sub ReadFromStream(ByVal stream As MstsStreamReader)
        fNull = False
        Dim readToken As MstsToken = stream.ReadStart()
        If readToken.Name <> Name Then
            stream.errors.add(stream.basestream.Position, _
                              "Parameter mismatch '" & readToken.Name & "''" & _
                              vbCrLf & vbCrLf & "File:" & stream.GetFileName & "" & vbCrLf & "Offset:" & stream.basestream.Position.ToString)
            ' Moving past the end makes IsAtEnd true for every enclosing block, so their child
            ' loops stop instead of reading on.
            stream.Position = stream.basestream.Length + 1
            Exit Sub
        End If
        fToken = readToken

        ' The subclass reads its values here, and ReadEnd then checks that they used up exactly
        ' the block's length.
        readcontentfromstream(stream)
        If Not stream.ReadEnd(fToken) Then
            stream.errors.add(stream.basestream.Position, _
                              "End of parameter expected for '" & fToken.Name & "''" & _
                              vbCrLf & vbCrLf & "File:" & stream.GetFileName & "" & vbCrLf & "Offset:" & stream.basestream.Position.ToString)
            stream.Position = stream.basestream.Length + 1
        End If
    End Sub

    ''' <summary>
    ''' WriteStart must come before the content and WriteEnd after it, on the same token, because
    ''' MstsBinWriter.WriteEnd patches the length at the offset WriteStart stored. Children get
    ''' indent + 1.
    ''' </summary>
    Public Sub WriteToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteStart(fToken, indent, HasContent())
        WriteContentToStream(stream, indent + 1)
        stream.WriteEnd(fToken, indent, HasContent())

    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return fToken.Name
        End Get
    End Property

    Public ReadOnly Property Tag() As String
        Get
            Return fToken.Tag
        End Get
    End Property

    Public ReadOnly Property Token() As MstsToken
        Get
            Return fToken
        End Get
    End Property


End Class

''' <summary>
''' Base of every block. ReadFromStream reads a block by checking its name, handing the content to
''' readcontentfromstream and checking its end, and WriteToStream writes it back. A subclass
''' supplies only its content handling and HasContent.
''' </summary>
Public MustInherit Class MstsParameter
    Private fToken As MstsToken
    ''' <summary>
    ''' Starts True. Reading or SetPresent sets it to False.
    ''' </summary>
    Private fNull As Boolean = True
    Public MustOverride Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
    Public MustOverride Sub readcontentfromstream(ByVal stream As MstsStreamReader)
    ''' <summary>
    ''' Passed on to WriteStart and WriteEnd, and MstsBinWriter ignores it.
    ''' </summary>
    Public MustOverride Function HasContent() As Boolean

    ' One of these three always. One is enough.
    Public Sub New(ByVal token As MstsToken)
        fToken = token
    End Sub
    Public Sub New(ByVal name As String)
        fToken = New MstsToken(name, "", 0)
    End Sub
    Public Sub New(ByVal name As String, ByVal tag As String)
        fToken = New MstsToken(name, tag, 0)
    End Sub

    Public ReadOnly Property IsNull()
        Get
            Return fNull
        End Get
    End Property

    Public Sub SetPresent()
        fNull = False
    End Sub

    Public Sub SetAbsent()
        fNull = True
    End Sub

    ''' <summary>
    ''' Each of these handlers logs its message with the current offset and then moves past the
    ''' stream end, so the IsAtEnd loops of this block and its parents stop.
    ''' </summary>
    Public Sub ParserUnexpectedChild(ByVal token As MstsToken, ByVal stream As MstsStreamReader)
        stream.errors.add(stream.Position, _
                          "Unexpected child '" & token.Name & "' for parameter '" & Name & "'" & _
                          vbCrLf & vbCrLf & "File:" & stream.GetFileName & "" & vbCrLf & "Offset:" & stream.basestream.Position.ToString)
        stream.Position = stream.basestream.Length + 1
    End Sub

    Public Sub ParserParameterMismatch(ByVal token As MstsToken, ByVal stream As MstsStreamReader)
        stream.errors.add(stream.Position, _
                          "Parameter mismatch '" & token.Name & "' for parameter '" & Name & "'" & _
                          vbCrLf & vbCrLf & "File:" & stream.GetFileName & "" & vbCrLf & "Offset:" & stream.basestream.Position.ToString)
        stream.Position = stream.basestream.Length + 1
    End Sub

    ''' <summary>
    ''' The message names this block's own token.
    ''' </summary>
    Public Sub ParserEndOfParameterExpected(ByVal token As MstsToken, ByVal stream As MstsStreamReader)
        stream.errors.add(stream.Position, _
                          "End of parameter expected for '" & fToken.Name & "''" & _
                          vbCrLf & vbCrLf & "File:" & stream.GetFileName & "" & vbCrLf & "Offset:" & stream.basestream.Position.ToString)
        stream.Position = stream.basestream.Length + 1
    End Sub

    ''' <summary>
    ''' The token argument is only used in error messages. The element's own token is replaced by
    ''' the one read when that has the element's name; another name is a mismatch, and nothing
    ''' more is read.
    ''' </summary>
    Public Sub ReadFromStream(ByVal token As MstsToken, ByVal stream As MstsStreamReader)
        ' Set before the name check, so even a mismatched block counts as present.
        fNull = False
        Dim readToken As MstsToken = stream.ReadStart()
        ' The stream's next block must carry this parameter's name. Callers peek the header first
        ' and pick the matching parameter.
        If readToken.Name <> Name Then
            ParserParameterMismatch(token, stream)
            Exit Sub
        End If
        fToken = readToken

        ' With MstsBinReader, a block at offset 40 with tag "ab" and one Float has length 1 + 4 +
        ' 4 = 9. Its content must leave the position at 57, or the end check fails.
        readcontentfromstream(stream)
        If Not stream.ReadEnd(fToken) Then
            ParserEndOfParameterExpected(token, stream)
            ' This replaces the Length + 1 set by the handler. Either way Position >= Length
            ' holds, so IsAtEnd stops the loops above.
            stream.Position = stream.basestream.Length
        End If
    End Sub

    ''' <summary>
    ''' MstsBinWriter ignores indent.
    ''' </summary>
    Public Sub WriteToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteStart(fToken, indent, HasContent())
        WriteContentToStream(stream, indent + 1)
        stream.WriteEnd(fToken, indent, HasContent())
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return fToken.Name
        End Get
    End Property

    Public ReadOnly Property Tag() As String
        Get
            Return fToken.Tag
        End Get
    End Property

    ''' <summary>
    ''' The token read from the stream replaces the constructed one, so after reading it carries the
    ''' file's tag, offset and length.
    ''' </summary>
    Public ReadOnly Property Token() As MstsToken
        Get
            Return fToken
        End Get
    End Property


End Class
