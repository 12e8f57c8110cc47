''' <summary>
''' Holds one shape block: a file name string followed by three child blocks, each kept in its own
''' nested parameter class. Reading takes the string first, then peeks each following block header
''' and dispatches by name to the matching child until the block ends. An unknown name logs an error
''' and stops the reading. Writing always emits the string and all three children in a fixed order,
''' keeping the values the constructors gave when nothing was read.
''' </summary>
Public Class MstsShapeData
    Inherits MstsParameter
    Public FileName As MstsString
    Public ESDDetailLevel As MstsESDDetailLevel
    Public ESDAlternativeTexture As MstsESDAlternativeTexture
    Public ESDNoVisualObstruction As MstsESDNoVisualObstruction

    Sub New(ByVal aFilename As String)
        ' The block is named "shape" and has no tag.
        MyBase.New("shape")
        FileName = New MstsString("FileName", aFilename)
        ESDDetailLevel = New MstsESDDetailLevel
        ESDAlternativeTexture = New MstsESDAlternativeTexture
        ESDNoVisualObstruction = New MstsESDNoVisualObstruction
    End Sub

    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        Dim s As MstsToken
        stream.ReadString(FileName)
        ' Children may come in any order. A child that repeats is read again into the same object,
        ' so the last one wins.
        Do While (Not stream.IsAtEnd(Me.Token))
            ' Peeking leaves the header in place for the child's ReadFromStream to read.
            s = stream.PeekStart
            Select Case s.Name
                Case "ESD_Detail_Level"
                    ESDDetailLevel.ReadFromStream(s, stream)
                Case "ESD_Alternative_Texture"
                    ESDAlternativeTexture.ReadFromStream(s, stream)
                Case "ESD_No_Visual_Obstruction"
                    ESDNoVisualObstruction.ReadFromStream(s, stream)
                Case Else
                    Me.ParserUnexpectedChild(s, stream)
                    ' ParserUnexpectedChild has already moved the position past the stream end, so
                    ' returning here stops the enclosing reads too.
                    Exit Sub
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Children are written at this block's indent, and their WriteToStream indents their content
    ''' one step further.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteString(FileName)
        ESDDetailLevel.WriteToStream(stream, indent)
        ESDAlternativeTexture.WriteToStream(stream, indent)
        ESDNoVisualObstruction.WriteToStream(stream, indent)
    End Sub

    Public Class MstsESDDetailLevel
        Inherits MstsParameter
        Private num As MstsUint

        Sub New()
            MyBase.New("ESD_Detail_Level")
            ' Defaults to 0 and is marked present, so a shape writes this child even when the file
            ' lacked it.
            num = New MstsUint("Num", 0)
            Me.SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(num)
        End Sub
    End Class

    Public Class MstsESDAlternativeTexture
        Inherits MstsParameter
        Private num As MstsUint

        Sub New()
            MyBase.New("ESD_Alternative_Texture")
            ' Defaults to 2.
            num = New MstsUint("Num", 2)
            Me.SetPresent()
        End Sub

        ''' <summary>
        ''' Also clears the null flag through the value setter.
        ''' </summary>
        Public Sub SetValue(ByVal value As UInteger)
            num.value = value
        End Sub


        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(num)
        End Sub
    End Class

    Public Class MstsESDNoVisualObstruction
        Inherits MstsParameter
        Private nulData As MstsUint

        Sub New()
            MyBase.New("ESD_No_Visual_Obstruction")
            nulData = New MstsUint("Void", 0)
            Me.SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The child's block may be empty. In that case nulData keeps its earlier value, which
            ' is 0 from the constructor.
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint(nulData)
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not nulData.IsNull Then
                stream.WriteUint(nulData)
            End If
        End Sub
    End Class
End Class
