''' <summary>
''' A block holding one string, with HasContent true only when that string is non-null.
''' </summary>
Public Class MstsComment
    Inherits MstsParameter
    Public Comment As New MstsString

    Sub New()
        MyBase.New("comment")
    End Sub

    Public Overrides Function HasContent() As Boolean
        Return (Not Comment.IsNull)
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        stream.ReadString(Comment)
    End Sub

    ''' <summary>
    ''' Writes no content, so the comment text is read here but not written back.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
    End Sub
End Class

Public Class MstsTexture
    Inherits MstsParameter

    Sub New()
        MyBase.New("texture")
    End Sub

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        Dim s As MstsToken
        Do While (Not stream.IsAtEnd(Me.Token))
            s = stream.PeekStart
            Select Case s.Name
                Case "shape_header"
                    Dim header As New MstsShape.MstsShapeHeader
                    header.ReadFromStream(s, stream)
                Case Else
                    ' Any child other than shape_header goes to ParserUnexpectedChild and ends
                    ' parsing of this block.
                    Me.ParserUnexpectedChild(s, stream)
                    Return
            End Select
            stream.SkipWhiteSpace()
        Loop
    End Sub

    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
    End Sub

    Public Overrides Function HasContent() As Boolean
        Return True
    End Function
End Class
