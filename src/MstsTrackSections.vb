''' <summary>
''' The TrackSections block of a tsection.dat: a count, then one TrackSection per section id with
''' its size and, for a curve, its radius and angle.
''' </summary>
Public Class MstsTrackSections : Inherits MstsParameter

    ''' <summary>
    ''' Kept as the file gives it, which is not always the number of sections that follow.
    ''' </summary>
    Public Count As MstsUint = New MstsUint("Count", 0UI)
    Public TrackSection As List(Of MstsTrackSection) = New List(Of MstsTrackSection)

    Public Sub New()
        MyBase.New("TrackSections")
    End Sub
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        stream.ReadUint(Me.Count)
        Do Until stream.IsAtEnd(Me.Token)
            Dim tok As MstsToken = stream.PeekStart
            Select Case tok.Name
                Case "TrackSection"
                    Dim section As New MstsTrackSection
                    section.ReadFromStream(tok, stream)
                    Me.TrackSection.Add(section)
                Case Else
                    Me.ParserUnexpectedChild(tok, stream)
                    Exit Sub
            End Select
            stream.SkipWhiteSpace()
        Loop
    End Sub
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteUint(Me.Count)
        For Each section As MstsTrackSection In Me.TrackSection
            section.WriteToStream(stream, indent)
        Next
    End Sub

    ''' <summary>
    ''' A section id, then SectionSize, and SectionCurve and SectionSkew where the section has them.
    ''' </summary>
    Public Class MstsTrackSection : Inherits MstsParameter

        Public SectionId As MstsUint = New MstsUint("SectionId", 0UI)
        Public SectionSize As MstsSectionSize = New MstsSectionSize
        Public SectionCurve As MstsSectionCurve = New MstsSectionCurve
        Public SectionSkew As MstsSectionSkew = New MstsSectionSkew

        Public Sub New()
            MyBase.New("TrackSection")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.SectionId)
            Do Until stream.IsAtEnd(Me.Token)
                Dim tok As MstsToken = stream.PeekStart
                Select Case tok.Name
                    Case "SectionSize"
                        Me.SectionSize.ReadFromStream(tok, stream)
                    Case "SectionCurve"
                        Me.SectionCurve.ReadFromStream(tok, stream)
                    Case "SectionSkew"
                        Me.SectionSkew.ReadFromStream(tok, stream)
                    Case Else
                        Me.ParserUnexpectedChild(tok, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.SectionId)
            Me.SectionSize.WriteToStream(stream, indent)
            If Not Me.SectionCurve.IsNull Then Me.SectionCurve.WriteToStream(stream, indent)
            If Not Me.SectionSkew.IsNull Then Me.SectionSkew.WriteToStream(stream, indent)
        End Sub
    End Class

    Public Class MstsSectionSize : Inherits MstsParameter

        Public Gauge As MstsFloat = New MstsFloat("Gauge", 0.0F)
        Public Length As MstsFloat = New MstsFloat("Length", 0.0F)

        Public Sub New()
            MyBase.New("SectionSize")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Gauge)
            stream.ReadFloat(Me.Length)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Gauge)
            stream.WriteFloat(Me.Length)
        End Sub
    End Class

    ''' <summary>
    ''' The radius in metres and the angle in degrees, negative to the left.
    ''' </summary>
    Public Class MstsSectionCurve : Inherits MstsParameter

        Public Radius As MstsFloat = New MstsFloat("Radius", 0.0F)
        Public Angle As MstsFloat = New MstsFloat("Angle", 0.0F)

        Public Sub New()
            MyBase.New("SectionCurve")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Radius)
            stream.ReadFloat(Me.Angle)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Radius)
            stream.WriteFloat(Me.Angle)
        End Sub
    End Class

    Public Class MstsSectionSkew : Inherits MstsParameter

        Public Angle As MstsFloat = New MstsFloat("Angle", 0.0F)

        Public Sub New()
            MyBase.New("SectionSkew")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Angle)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Angle)
        End Sub
    End Class

End Class
