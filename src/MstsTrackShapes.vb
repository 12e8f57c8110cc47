''' <summary>
''' The TrackShapes block of a tsection.dat: a count, then one TrackShape per shape id, naming its
''' file and the sections along each of its paths.
''' </summary>
Public Class MstsTrackShapes : Inherits MstsParameter

    ''' <summary>
    ''' Kept as the file gives it, which is not always the number of shapes that follow.
    ''' </summary>
    Public Count As MstsUint = New MstsUint("Count", 0UI)
    Public TrackShape As List(Of MstsTrackShape) = New List(Of MstsTrackShape)

    Public Sub New()
        MyBase.New("TrackShapes")
    End Sub
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        stream.ReadUint(Me.Count)
        Do Until stream.IsAtEnd(Me.Token)
            Dim tok As MstsToken = stream.PeekStart
            Select Case tok.Name
                Case "TrackShape"
                    Dim shape As New MstsTrackShape
                    shape.ReadFromStream(tok, stream)
                    Me.TrackShape.Add(shape)
                Case Else
                    Me.ParserUnexpectedChild(tok, stream)
                    Exit Sub
            End Select
            stream.SkipWhiteSpace()
        Loop
    End Sub
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteUint(Me.Count)
        For Each shape As MstsTrackShape In Me.TrackShape
            shape.WriteToStream(stream, indent)
        Next
    End Sub

    ''' <summary>
    ''' A shape id, its file name, the number of paths and a SectionIdx per path. The other
    ''' children are written only where the shape has them.
    ''' </summary>
    Public Class MstsTrackShape : Inherits MstsParameter

        Public ShapeId As MstsUint = New MstsUint("ShapeId", 0UI)
        Public FileName As MstsFileName = New MstsFileName
        Public NumPaths As MstsNumPaths = New MstsNumPaths
        Public SectionIdx As List(Of MstsSectionIdx) = New List(Of MstsSectionIdx)
        Public MainRoute As MstsMainRoute = New MstsMainRoute
        Public ClearanceDist As MstsClearanceDist = New MstsClearanceDist
        Public TunnelShape As MstsShapeKind = New MstsShapeKind("TunnelShape")
        Public RoadShape As MstsShapeKind = New MstsShapeKind("RoadShape")
        Public CrossoverShape As MstsShapeKind = New MstsShapeKind("CrossoverShape")
        Public ManualJunctionShape As MstsShapeKind = New MstsShapeKind("ManualJunctionShape")
        Public XoverPts As MstsXoverPts = New MstsXoverPts

        Public Sub New()
            MyBase.New("TrackShape")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.ShapeId)
            Do Until stream.IsAtEnd(Me.Token)
                Dim tok As MstsToken = stream.PeekStart
                Select Case tok.Name
                    Case "FileName"
                        Me.FileName.ReadFromStream(tok, stream)
                    Case "NumPaths"
                        Me.NumPaths.ReadFromStream(tok, stream)
                    Case "SectionIdx"
                        Dim path As New MstsSectionIdx
                        path.ReadFromStream(tok, stream)
                        Me.SectionIdx.Add(path)
                    Case "MainRoute"
                        Me.MainRoute.ReadFromStream(tok, stream)
                    Case "ClearanceDist"
                        Me.ClearanceDist.ReadFromStream(tok, stream)
                    Case "TunnelShape"
                        Me.TunnelShape.ReadFromStream(tok, stream)
                    Case "RoadShape"
                        Me.RoadShape.ReadFromStream(tok, stream)
                    Case "CrossoverShape"
                        Me.CrossoverShape.ReadFromStream(tok, stream)
                    Case "ManualJunctionShape"
                        Me.ManualJunctionShape.ReadFromStream(tok, stream)
                    Case "XoverPts"
                        Me.XoverPts.ReadFromStream(tok, stream)
                    Case Else
                        Me.ParserUnexpectedChild(tok, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.ShapeId)
            Me.FileName.WriteToStream(stream, indent)
            Me.NumPaths.WriteToStream(stream, indent)
            For Each path As MstsSectionIdx In Me.SectionIdx
                path.WriteToStream(stream, indent)
            Next
            If Not Me.MainRoute.IsNull Then Me.MainRoute.WriteToStream(stream, indent)
            If Not Me.ClearanceDist.IsNull Then Me.ClearanceDist.WriteToStream(stream, indent)
            If Not Me.TunnelShape.IsNull Then Me.TunnelShape.WriteToStream(stream, indent)
            If Not Me.RoadShape.IsNull Then Me.RoadShape.WriteToStream(stream, indent)
            If Not Me.CrossoverShape.IsNull Then Me.CrossoverShape.WriteToStream(stream, indent)
            If Not Me.ManualJunctionShape.IsNull Then Me.ManualJunctionShape.WriteToStream(stream, indent)
            If Not Me.XoverPts.IsNull Then Me.XoverPts.WriteToStream(stream, indent)
        End Sub
    End Class

    Public Class MstsFileName : Inherits MstsParameter

        Public FileName As MstsString = New MstsString("FileName", "")

        Public Sub New()
            MyBase.New("FileName")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.FileName)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.FileName)
        End Sub
    End Class

    Public Class MstsNumPaths : Inherits MstsParameter

        Public Paths As MstsUint = New MstsUint("Paths", 0UI)

        Public Sub New()
            MyBase.New("NumPaths")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.Paths)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.Paths)
        End Sub
    End Class

    ''' <summary>
    ''' One path: the number of sections, the path's start X, Y, Z and angle, then the section ids
    ''' along it.
    ''' </summary>
    Public Class MstsSectionIdx : Inherits MstsParameter

        Public NumSections As MstsUint = New MstsUint("NumSections", 0UI)
        Public X As MstsFloat = New MstsFloat("X", 0.0F)
        Public Y As MstsFloat = New MstsFloat("Y", 0.0F)
        Public Z As MstsFloat = New MstsFloat("Z", 0.0F)
        Public Angle As MstsFloat = New MstsFloat("Angle", 0.0F)
        Public Sections As List(Of MstsUint) = New List(Of MstsUint)

        Public Sub New()
            MyBase.New("SectionIdx")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.NumSections)
            stream.ReadFloat(Me.X)
            stream.ReadFloat(Me.Y)
            stream.ReadFloat(Me.Z)
            stream.ReadFloat(Me.Angle)
            Do Until stream.IsAtEnd(Me.Token)
                Dim section As New MstsUint("Section")
                stream.ReadUint(section)
                Me.Sections.Add(section)
            Loop
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.NumSections)
            stream.WriteFloat(Me.X)
            stream.WriteFloat(Me.Y)
            stream.WriteFloat(Me.Z)
            stream.WriteFloat(Me.Angle)
            For Each section As MstsUint In Me.Sections
                stream.WriteUint(section)
            Next
        End Sub
    End Class

    Public Class MstsMainRoute : Inherits MstsParameter

        Public Path As MstsUint = New MstsUint("Path", 0UI)

        Public Sub New()
            MyBase.New("MainRoute")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.Path)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.Path)
        End Sub
    End Class

    Public Class MstsClearanceDist : Inherits MstsParameter

        Public Distance As MstsFloat = New MstsFloat("Distance", 0.0F)

        Public Sub New()
            MyBase.New("ClearanceDist")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Distance)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Distance)
        End Sub
    End Class

    ''' <summary>
    ''' An empty marker block, TunnelShape ( ) and the like, present or not.
    ''' </summary>
    Public Class MstsShapeKind : Inherits MstsParameter

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        End Sub
    End Class

    ''' <summary>
    ''' The crossover points of a crossover shape: a count, then an XoverPt of coordinates each.
    ''' </summary>
    Public Class MstsXoverPts : Inherits MstsParameter

        Public Count As MstsUint = New MstsUint("Count", 0UI)
        Public XoverPt As List(Of MstsXoverPt) = New List(Of MstsXoverPt)

        Public Sub New()
            MyBase.New("XoverPts")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.Count)
            Do Until stream.IsAtEnd(Me.Token)
                Dim tok As MstsToken = stream.PeekStart
                Select Case tok.Name
                    Case "XoverPt"
                        Dim point As New MstsXoverPt
                        point.ReadFromStream(tok, stream)
                        Me.XoverPt.Add(point)
                    Case Else
                        Me.ParserUnexpectedChild(tok, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.Count)
            For Each point As MstsXoverPt In Me.XoverPt
                point.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    Public Class MstsXoverPt : Inherits MstsParameter

        Public Values As List(Of MstsFloat) = New List(Of MstsFloat)

        Public Sub New()
            MyBase.New("XoverPt")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Do Until stream.IsAtEnd(Me.Token)
                Dim value As New MstsFloat("Value")
                stream.ReadFloat(value)
                Me.Values.Add(value)
            Loop
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            For Each value As MstsFloat In Me.Values
                stream.WriteFloat(value)
            Next
        End Sub
    End Class

End Class
