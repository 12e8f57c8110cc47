Public Class PackageFile
  Public package As New ProfilePackage
  Private dppPackage As dppPackage
  Private fFileName As String = ""
  Private fFormat = ""
  Public dppText As String
  Private Const MaxDeflateRatio As Long = 1032
#Region "io"
  ''' <summary>
  ''' Reports True only after Load has accepted a compressed binary file or LoadDpp has accepted a
  ''' .dpp file, since both set fFormat to "CB"; a UTF-16 load sets it to "UT".
  ''' </summary>
  Function IsBinary() As Boolean
    Return fFormat = "CB"
  End Function

  ''' <summary>
  ''' Classifies the file by its first two bytes: "UT" for a UTF-16 little-endian byte-order mark
  ''' (255 then 254), "CB" for 0 then 253, and "??" for anything else. A "UT" result also loads the
  ''' text into package through LoadUnicode.
  ''' </summary>
  Public Function GetFileType(ByVal filename As String) As String
    Dim filestream As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
    GetFileType = "??"
    ' VB's And does not short-circuit, so both ReadByte calls run and the stream always advances
    ' two bytes, whatever the first byte is.
    If filestream.ReadByte = 255 And filestream.ReadByte = 254 Then
      filestream.Close()
      GetFileType = "UT"
      LoadUnicode(filename)
    Else
      ' Rewinds because the byte-order-mark test has already consumed the first two bytes.
      filestream.Position = 0
      If filestream.ReadByte = 0 And filestream.ReadByte = 253 Then
        GetFileType = "CB"
      End If
    End If
    filestream.Close()
  End Function

  ''' <summary>
  ''' Loads either a UTF-16 text package or a compressed binary one into package. The binary layout
  ''' is two marker bytes, a 4-byte uncompressed length and then the compressed body. Failures are
  ''' reported in a message box and leave package as it was.
  ''' </summary>
  Public Sub Load(ByVal filename As String)
    fFileName = filename
    Dim filestream As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
    If filestream.ReadByte = 255 And filestream.ReadByte = 254 Then
      filestream.Close()
      fFormat = "UT"
      LoadUnicode(filename)
    Else
      filestream.Position = 0
      If filestream.ReadByte = 0 And filestream.ReadByte = 253 Then
        ' The four bytes after the 0, 253 marker hold the uncompressed length, read with
        ' BitConverter in the machine's byte order.
        Dim aBytes2(3) As Byte
        filestream.Read(aBytes2, 0, 4)
        Dim ulen As UInt32 = BitConverter.ToUInt32(aBytes2, 0)
        ' Everything after the 6-byte header (two marker bytes plus the length) is the compressed
        ' body.
        Dim cBytes(filestream.Length - 6) As Byte
        filestream.Read(cBytes, 0, filestream.Length - 6)
        filestream.Close()
        ' Refuses an implausible stated length before allocating the output buffer. For example, a
        ' 100-byte body allows at most 103200 bytes, so a header claiming 200000 stops the load
        ' here.
        If ulen > CLng(cBytes.Length) * MaxDeflateRatio Then
          MsgBox("Unable to decompress file:" & filename)
          Exit Sub
        End If
        Dim uBytes(ulen - 1) As Byte
        Dim decompressedLength As Integer
        Dim zl As New Zlib
        decompressedLength = zl.DeCompressBytes(cBytes, ulen, uBytes)
        ' Only an exact match with the stated length is accepted; a short result is treated as a
        ' failed decompression.
        If decompressedLength = ulen Then
          fFormat = "CB"
          LoadBinary(filename, uBytes)
        Else
          MsgBox("Unable to decompress file:" & filename)
        End If
      Else
        filestream.Close()
        MsgBox("Invalid format for file:" & filename)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reads a .dpp file, which starts with the same 255, 254 mark as a text package but is
  ''' compressed. It passes the decompressed bytes to the LoadDpp overload that converts them into
  ''' package.
  ''' </summary>
  Public Sub LoadDpp(ByVal filename As String)
    fFileName = filename
    Dim filestream As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
    If filestream.ReadByte = 255 And filestream.ReadByte = 254 Then
      ' The uncompressed length sits at offset 8. The four bytes after it are skipped, so the
      ' compressed body starts at offset 16.
      filestream.Position = 8
      Dim aBytes2(3) As Byte
      filestream.Read(aBytes2, 0, 4)
      filestream.Position += 4
      Dim ulen As UInt32 = BitConverter.ToUInt32(aBytes2, 0)
      ' Takes Length - 20 bytes from offset 16, so the final four bytes of the file are not part
      ' of the body.
      Dim cBytes(filestream.Length - 12 - 8) As Byte
      filestream.Read(cBytes, 0, filestream.Length - 12 - 8)
      filestream.Close()
      If ulen > CLng(cBytes.Length) * MaxDeflateRatio Then
        MsgBox("Unable to decompress file:" & filename)
        Exit Sub
      End If
      Dim uBytes(ulen - 1) As Byte
      Dim decompressedLength As Integer
      Dim zl As New Zlib
      decompressedLength = zl.DeCompressBytes(cBytes, ulen, uBytes)
      If decompressedLength = ulen Then
        fFormat = "CB"
        Dim debug As New System.IO.FileStream(filename & ".bin", IO.FileMode.Create)
        debug.Write(uBytes, 0, uBytes.Length)
        debug.Close()
        LoadDpp(filename, uBytes)
      Else
        MsgBox("Unable to decompress file:" & filename)
      End If
    Else
      filestream.Close()
      MsgBox("Invalid format for file:" & filename)
    End If
  End Sub
#End Region
#Region "read"
  ''' <summary>
  ''' Reads into package from a reader the caller has already opened. It skips leading whitespace
  ''' before peeking at the first token, and closes that reader when done.
  ''' </summary>
  Public Sub ReadUnicode(ByVal filename As String, readStream As MstsUniReader)
    readStream.SkipWhiteSpace()
    Dim tok As MstsToken = readStream.PeekStart
    readStream.ReadParameter(tok, package)
    package.SetFilename(filename)
    readStream.closeRead()
    Exit Sub
  End Sub

  ''' <summary>
  ''' Opens the reader with the same '-' and ChrW(0) arguments that SaveUnicode passes to
  ''' WriteHeader, so the files it writes read back here.
  ''' </summary>
  Public Sub LoadUnicode(ByVal fileName As String)
    Dim uReader As New MstsUniReader
    uReader.OpenRead(fileName, "-"c, ChrW(0))
    Dim tok As MstsToken = uReader.PeekStart
    uReader.ReadParameter(tok, package)
    package.SetFilename(fileName)
    uReader.closeRead()
    Exit Sub
  End Sub

  ''' <summary>
  ''' Parses already decompressed bytes and also flags package itself as binary, separately from
  ''' this class's fFormat.
  ''' </summary>
  Public Sub LoadBinary(ByVal fileName As String, aBytes() As Byte)
    Dim bReader As New MstsBinReader
    bReader.OpenReadPackage(fileName, aBytes)
    Dim tok As MstsToken = bReader.PeekStart
    bReader.ReadParameter(tok, package)
    package.SetFilename(fileName)
    package.SetBinary()
    bReader.closeRead()
    Exit Sub
  End Sub

  ''' <summary>
  ''' Converts a decoded .dpp into a ProfilePackage. Each dpp profile becomes a Profile keyed by its
  ''' id, with its materials, parts (extrusions and vertex runs) and detail levels copied field by
  ''' field. Any field this code copies is marked present.
  ''' </summary>
  Public Sub LoadDpp(ByVal fileName As String, aBytes() As Byte)
    Dim bReader As New MstsDppReader
    Dim dpp As New dppPackage
    bReader.OpenReadDpp(fileName, aBytes)
    Dim tok As MstsToken = bReader.PeekStart
    bReader.ReadParameter(tok, dpp)
    ' On any parse error the errors are shown and nothing is copied, so package keeps its previous
    ' content.
    If bReader.errors.errorList.Count > 0 Then
      MsgBox(bReader.errors.getErrorText)
      dpp = New dppPackage
      bReader.closeRead()
      Exit Sub
    End If
    bReader.closeRead()
    SaveUnicode(dpp, fileName & ".txt")
    package.SetFilename(fileName)
    package.SetBinary()
    package.Token.Tag = dpp.head.iD.id.ToString
    package.dppText = package.WriteToText

    ' Title, email and url are marked present so that they are written out later.
    package.title.title.value = dpp.head.title.title.ToString
    package.title.SetPresent()
    package.ownerEmail.email.value = dpp.head.email.email.ToString
    package.ownerEmail.SetPresent()
    package.url.url.value = dpp.head.support.url.ToString
    package.url.SetPresent()

    ' Dictionary.Add at the end of this loop throws if two dpp profiles share an id.
    For Each p In dpp.profiles.profile
      Dim prof As New Profile
      prof.Token.Tag = p.id.id.value
      prof.Title.Title.value = p.title.title.value
      prof.Title.SetPresent()
      prof.Description.SetPresent()
      prof.Description.Description.value = "Converted from v0.62 binary package."
      ' The gauge comes from the dpp head, so every converted profile gets the same value.
      If Not dpp.head.gauge.IsNull Then
        prof.Gauge.Gauge.value = dpp.head.gauge.gauge.value
        prof.Gauge.SetPresent()
      End If
      If p.inherit.ref.value <> "" Then
        prof.Inherit.ref.value = p.inherit.ref.value
        prof.Inherit.SetPresent()
      Else
        prof.Inherit.SetAbsent()
      End If
      ' The profile and its Materials are marked present even when the dpp lists no materials.
      prof.SetPresent()
      prof.Materials.SetPresent()
      For Each m In p.materials.material
        Dim mat As New Profile.ProfileMaterial
        mat.SetPresent()
        mat.Token.Tag = m.title.title.ToString
        If m.inherit.ref.value <> "" Then
          mat.Inherit.Ref.value = m.inherit.ref.ToString
          mat.Inherit.SetPresent()
        Else
          mat.Inherit.SetAbsent()
        End If

        ' Image, shader and filter are copied only when non-empty; otherwise they stay in their
        ' default state.
        If m.image.image.value <> "" Then
          mat.Image.ImageName.value = m.image.image.ToString
          mat.Image.SetPresent()
        End If
        If m.shader.shader.value <> "" Then
          mat.Shader.ShaderName.value = m.shader.shader.ToString
          mat.Shader.SetPresent()
        End If
        If m.filter.filter.value <> "" Then
          mat.Filter.FilterName.value = m.filter.filter.ToString
          mat.Filter.SetPresent()
        End If
        ' The .dpp holds the codes that Lighting.ToInt, AlphaTestMode.ToUint and ZbufferMode.ToUint
        ' give, so each code becomes the name they map to. A code with no name is kept as its
        ' number, which they read as their default: lighting -1, alpha test 0, z-buffer 1.
        If Not m.lightingIdx.idx.IsNull Then
          ' Choose returns Nothing for an index outside 1..8, and If then falls back to the
          ' number. For example, -5 gives index 1 "OptSpecular0" and -12 gives index 8
          ' "DarkShade", while -4 gives index 0 and stays "-4".
          mat.Lighting.LightingMode.value = If(Choose(-4 - m.lightingIdx.idx.value, "OptSpecular0", "OptSpecular25", "OptSpecular750", "OptFullBright", "Cruciform", "CruciformLong", "OptHalfBright", "DarkShade"), m.lightingIdx.idx.value.ToString)
          mat.Lighting.SetPresent()
        End If
        If Not m.atm.atm.IsNull Then
          ' Only code 1 has a name here; any other code is kept as its number.
          mat.AlphaTestMode.Mode.value = If(m.atm.atm.value = 1, "trans", m.atm.atm.value.ToString)
          mat.AlphaTestMode.SetPresent()
        End If
        If Not m.mipMapLodBias.IsNull Then
          mat.MipMapLodBias.Bias.value = m.mipMapLodBias.bias.value
          mat.MipMapLodBias.SetPresent()
        End If
        If Not m.zbm.IsNull Then
          ' The index is the code plus one: 0 gives "none", 2 gives "write" and 3 gives "test".
          ' Code 1 hits the Nothing slot and stays "1".
          mat.ZbufferMode.Mode.value = If(Choose(m.zbm.zbm.value + 1, "none", Nothing, "write", "test"), m.zbm.zbm.value.ToString)
          mat.ZbufferMode.SetPresent()
        End If

        prof.Materials.Add(mat)
      Next
      For Each pp In p.parts.part
        Dim ppart As New Profile.ProfilePart
        ppart.SetPresent()
        ppart.Token.Tag = pp.title.title.ToString
        If Not pp.inherit.IsNull Then
          ppart.Inherit.Ref.value = pp.inherit.ref.ToString
          ppart.Inherit.SetPresent()
        Else
          ppart.Inherit.SetAbsent()
        End If
        For Each e In pp.extrusions.extrusion
          Dim extrusion As New Profile.PartExtrusion
          extrusion.SetPresent()
          extrusion.Token.Tag = e.title.title.ToString
          If Not e.inherit.IsNull Then
            extrusion.Inherit.Ref.value = e.inherit.ref.ToString
            extrusion.Inherit.SetPresent()
          Else
            extrusion.Inherit.SetAbsent()
          End If
          If Not e.clearVertices.IsNull Then
            extrusion.ClearVertices.void.value = e.clearVertices.clear.value
            extrusion.ClearVertices.SetPresent()
          Else
            extrusion.ClearVertices.SetAbsent()
          End If
          If Not e.material.IsNull Then
            extrusion.Material.MatName.value = e.material.matId.ToString
            extrusion.Material.SetPresent()
          Else
            extrusion.Material.SetAbsent()
          End If
          If Not e.uScale.IsNull Then
            extrusion.UScale.Length.value = e.uScale.uscale.value
            extrusion.UScale.SetPresent()
          Else
            extrusion.UScale.SetAbsent()
          End If
          If Not e.vScale.IsNull Then
            extrusion.VScale.Length.value = e.vScale.vscale.value
            extrusion.VScale.SetPresent()
          Else
            extrusion.VScale.SetAbsent()
          End If
          If Not e.maxSegLen.IsNull Then
            extrusion.MaxSegLength.Length.value = e.maxSegLen.maxSegLen.value
            extrusion.MaxSegLength.SetPresent()
          Else
            extrusion.MaxSegLength.SetAbsent()
          End If

          If Not e.smoothGroup.IsNull Then
            extrusion.SmoothGroup.Group.value = e.smoothGroup.group.value
            extrusion.SmoothGroup.SetPresent()
          Else
            extrusion.SmoothGroup.SetAbsent()
          End If
          ' Vertices are grouped into runs, and a break vertex closes the current run as its last
          ' member. For example, A, B(break), C, D gives the runs [A, B] and [C, D].
          Dim partv As New Profile.PartVertices
          partv.SetPresent()
          For Each v In e.vertices.vertex
            Dim vx As New Profile.PartVertex
            vx.SetPresent()
            vx.Point.SetPresent()
            vx.UVPoint.SetPresent()
            vx.Point.X.value = v.x.value
            vx.Point.Y.value = v.y.value
            vx.UVPoint.U.value = v.point.uvPoint.u.value
            vx.UVPoint.V.value = v.point.uvPoint.v.value
            If v.isBreak Then
              partv.Vertex.Add(vx)
              extrusion.Vertices.Add(partv)
              partv = New Profile.PartVertices
              partv.SetPresent()
            Else
              partv.Vertex.Add(vx)
            End If
          Next
          ' The trailing run is added only when it has vertices, so a final break vertex leaves no
          ' empty run behind.
          If partv.Vertex.Count > 0 Then extrusion.Vertices.Add(partv)
          ppart.Add(extrusion)
        Next
        prof.Parts.Add(ppart)
      Next
      prof.Parts.SetPresent()
      For Each dl In p.detail_levels.detail_level
        Dim pdl As New Profile.ProfileDetailLevel
        pdl.SetPresent()
        pdl.Token.Tag = dl.title.title.ToString
        If Not dl.inherit.IsNull Then
          pdl.Inherit.Ref.value = dl.inherit.ref.ToString
          pdl.Inherit.SetPresent()
        Else
          pdl.Inherit.SetAbsent()
        End If
        If Not dl.distance.IsNull Then
          pdl.Distance.distance.value = dl.distance.distance.value
          pdl.Distance.SetPresent()
        Else
          pdl.Distance.SetAbsent()
        End If
        If Not dl.quality.IsNull Then
          pdl.Quality.perc.value = dl.quality.quality.value
          pdl.Quality.SetPresent()
        Else
          pdl.Quality.SetAbsent()
        End If

        pdl.LodObject.SetPresent()
        For Each o In dl.objects.objectList
          Dim obj As New Profile.LodObject
          obj.SetPresent()
          obj.Token.Tag = o.title.title.ToString
          ' An all-zero origin is left absent rather than written as 0, 0, 0.
          If o.origin.x.value <> 0 Or o.origin.y.value <> 0 Or o.origin.z.value <> 0 Then
            obj.Origin.SetPresent()
            obj.Origin.X.value = o.origin.x.value
            obj.Origin.Y.value = o.origin.y.value
            obj.Origin.Z.value = o.origin.z.value
          End If

          For Each dp In o.draw_parts.drawList
            Dim part As New Profile.ObjectPart
            part.SetPresent()
            part.PartName.value = dp.title.title.ToString
            obj.Part.Add(part)
          Next
          ' An object with no parent becomes the level's root: its title, origin and parts go onto
          ' pdl.LodObject itself. Every other object is added as a child keyed by its title. With
          ' several parentless objects, their parts accumulate and the last one's title wins.
          If o.parent.parent.value = "" Then
            pdl.LodObject.Token.Tag = o.title.title.ToString
            If o.origin.x.value <> 0 Or o.origin.y.value <> 0 Or o.origin.z.value <> 0 Then
              pdl.LodObject.Origin.SetPresent()
              pdl.LodObject.Origin.X.value = o.origin.x.value
              pdl.LodObject.Origin.Y.value = o.origin.y.value
              pdl.LodObject.Origin.Z.value = o.origin.z.value
            End If
            pdl.LodObject.Part.AddRange(obj.Part)
          Else
            pdl.LodObject.Children.Add(obj.Token.Tag, obj)
          End If
        Next
        prof.Lods.Add(pdl)
      Next
      prof.Lods.SetPresent()
      package.profile.Add(p.id.id.ToString, prof)
    Next


  End Sub
#End Region
#Region "write"
  ''' <summary>
  ''' An empty name falls back to the file last loaded. The header is written first and the package
  ''' body second; the body is then compressed and the result written to the file.
  ''' </summary>
  Public Sub SaveBinary(ByVal fileName As String)
    If fileName = "" Then fileName = fFileName
    Dim bWriter As New MstsBinWriter
    bWriter.writeProfileHeader()
    bWriter.WriteParameter(package)
    bWriter.CompressPackage()
    bWriter.WriteToFile(fileName)
  End Sub

  ''' <summary>
  ''' An empty name falls back to the file last loaded.
  ''' </summary>
  Public Sub SaveUnicode(Optional ByVal fileName As String = "")
    If fileName = "" Then fileName = fFileName
    Dim uWriter As New MstsUniWriter
    uWriter.WriteHeader("-"c, ChrW(0))
    uWriter.WriteParameter(package)
    uWriter.WriteCrLf()
    uWriter.WriteToFile(fileName)
  End Sub

  ''' <summary>
  ''' Writes a raw dppPackage rather than package, using the same header as the other overload.
  ''' </summary>
  Public Sub SaveUnicode(ByVal pack As dppPackage, Optional ByVal fileName As String = "")
    If fileName = "" Then fileName = fFileName
    Dim uWriter As New MstsUniWriter
    uWriter.WriteHeader("-"c, ChrW(0))
    uWriter.WriteParameter(pack)
    uWriter.WriteCrLf()
    uWriter.WriteToFile(fileName)
  End Sub
#End Region

End Class

''' <summary>
''' Root parameter of a profile package under the token name "package". It holds the package
''' metadata, an optional protect block and the profiles keyed by their tag.
''' </summary>
Public Class ProfilePackage
  Inherits MstsParameter
  Private fFileName As String = ""
  Private fType As String
  Private fIsBinary As Boolean = False
  Public dppText As String = ""
  Public title As New PackageTitle
  Public description As New PackageDescription
  Public ownerName As New PackageOwnerName
  Public ownerEmail As New PackageOwnerEmail
  Public ownerKey As New PackageOwnerKey
  Public url As New PackageUrl
  Public protect As New Profile.ProfileProtect
  Public profile As New Dictionary(Of String, Profile)
  Public comments As New List(Of MstsComment)
  Sub New()
    MyBase.New("package")
  End Sub

  ''' <summary>
  ''' True only when every profile reports IsBuilt, so an empty package counts as built.
  ''' </summary>
  Public ReadOnly Property IsBuilt As Boolean
    Get
      IsBuilt = True
      For Each p In profile.Values
        If Not p.IsBuilt Then IsBuilt = False
      Next
    End Get
  End Property
  Public ReadOnly Property IsBinary() As Boolean
    Get
      Return fIsBinary
    End Get
  End Property
  Public Sub SetBinary()
    fIsBinary = True
  End Sub

  Public Function GetFilename() As String
    GetFilename = fFileName
  End Function
  Public Function GetFileType() As String
    GetFileType = fType
  End Function
  Public Sub SetFilename(ByVal filename As String)
    fFileName = filename
  End Sub

  ''' <summary>
  ''' Returns Nothing when no profile has that id, instead of throwing.
  ''' </summary>
  Public Function GetProfileById(ByVal id As String)
    GetProfileById = Nothing
    If profile.ContainsKey(id) Then
      GetProfileById = profile(id)
    End If
  End Function
  Public Overrides Function ToString() As String
    Return title.title.value
  End Function

  ''' <summary>
  ''' Renders a single profile as text. The Dictionary indexer throws KeyNotFoundException if pid is
  ''' absent.
  ''' </summary>
  Public Function WriteToText(ByRef pid As String) As String
    Dim uWriter As New MstsUniWriter
    uWriter.WriteHeader("-"c, ChrW(0))
    uWriter.WriteParameter(profile(pid))
    uWriter.WriteCrLf()
    Dim sb As New System.Text.StringBuilder
    uWriter.basestream.Position = 0
    ' The writer's stream is UTF-16 little-endian, so each pair is low byte then high byte. For
    ' example, 0x41 then 0x00 gives 0x41 + 0 * 256 = "A". The header written above is included in
    ' the text.
    For i As Integer = 0 To uWriter.basestream.Length - 1 Step 2
      Dim iu As Integer = uWriter.basestream.ReadByte
      iu += uWriter.basestream.ReadByte * 256
      sb.Append(ChrW(iu))
    Next
    Return sb.ToString

  End Function
  ''' <summary>
  ''' Same decoding as the overload above, but renders the whole package.
  ''' </summary>
  Public Function WriteToText() As String
    Dim uWriter As New MstsUniWriter
    uWriter.WriteHeader("-"c, ChrW(0))
    uWriter.WriteParameter(Me)
    uWriter.WriteCrLf()
    Dim sb As New System.Text.StringBuilder
    uWriter.basestream.Position = 0
    For i As Integer = 0 To uWriter.basestream.Length - 1 Step 2
      Dim iu As Integer = uWriter.basestream.ReadByte
      iu += uWriter.basestream.ReadByte * 256
      sb.Append(ChrW(iu))
    Next
    Return sb.ToString

  End Function
#Region "stream read and write"
  Public Overrides Function HasContent() As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Children may come in any order and are dispatched by token name; the match is case-sensitive,
  ''' so "Description" needs its capital. Profiles are keyed by their tag, and Dictionary.Add throws
  ''' if a tag repeats.
  ''' </summary>
  Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
    Do Until stream.IsAtEnd(Token)
      Dim tok = stream.PeekStart
      Select Case tok.Name
        Case "comment"
          Dim comment As New MstsComment
          comment.ReadFromStream(tok, stream)
          comments.Add(comment)
        Case "protect"
          protect.ReadFromStream(tok, stream)
        Case "title"
          title.ReadFromStream(tok, stream)
        Case "Description"
          description.ReadFromStream(tok, stream)
        Case "owner_name"
          ownerName.ReadFromStream(tok, stream)
        Case "owner_email"
          ownerEmail.ReadFromStream(tok, stream)
        Case "url"
          url.ReadFromStream(tok, stream)
        Case "owner_key"
          ownerKey.ReadFromStream(tok, stream)
        Case "profile"
          Dim prof As New Profile
          prof.ReadFromStream(tok, stream)
          profile.Add(prof.Tag, prof)
        ' An unrecognised child is handed to ParserUnexpectedChild, and reading of this package
        ' stops there.
        Case Else
          ParserUnexpectedChild(tok, stream)
          Exit Sub
      End Select
      stream.SkipWhiteSpace()
    Loop
  End Sub
  ''' <summary>
  ''' Writes the metadata in a fixed order regardless of the order it was read in, skipping any
  ''' block that reports IsNull. The profiles follow in dictionary order.
  ''' </summary>
  Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)

    If Not title.IsNull Then title.WriteToStream(stream, indent)
    If Not description.IsNull Then description.WriteToStream(stream, indent)
    If Not ownerName.IsNull Then ownerName.WriteToStream(stream, indent)
    If Not ownerEmail.IsNull Then ownerEmail.WriteToStream(stream, indent)
    If Not ownerKey.IsNull Then ownerKey.WriteToStream(stream, indent)
    If Not url.IsNull Then url.WriteToStream(stream, indent)
    If Not protect.IsNull Then protect.WriteToStream(stream, indent)

    For Each p In profile.Values
      p.WriteToStream(stream, indent)
    Next
  End Sub

#End Region

  ''' <summary>
  ''' Each nested class wraps one MstsString under its own token name and reads or writes just that
  ''' string.
  ''' </summary>
  Public Class PackageTitle
    Inherits MstsParameter
    Public title As New MstsString("title", "")
    Sub New()
      MyBase.New("title")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(title)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(title)
    End Sub
  End Class

  Public Class PackageDescription
    Inherits MstsParameter
    Public description As New MstsString("Description", "")
    Sub New()
      MyBase.New("Description")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(description)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(description)
    End Sub
  End Class

  ''' <summary>
  ''' The token is "owner_name" but the wrapped string is named "name"; the other wrappers also name
  ''' the string separately from the token.
  ''' </summary>
  Public Class PackageOwnerName
    Inherits MstsParameter
    Public owner As New MstsString("name", "")
    Sub New()
      MyBase.New("owner_name")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(owner)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(owner)
    End Sub
  End Class

  Public Class PackageOwnerEmail
    Inherits MstsParameter
    Public email As New MstsString("email", "")
    Sub New()
      MyBase.New("owner_email")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(email)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(email)
    End Sub
  End Class

  Public Class PackageOwnerKey
    Inherits MstsParameter
    Public key As New MstsString("key", "")
    Sub New()
      MyBase.New("owner_key")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(key)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(key)
    End Sub
  End Class

  Public Class PackageUrl
    Inherits MstsParameter
    Public url As New MstsString("url", "")
    Sub New()
      MyBase.New("url")
    End Sub
    Public Overrides Function HasContent() As Boolean
      Return False
    End Function
    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
      stream.ReadString(url)
    End Sub
    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      stream.WriteString(url)
    End Sub
  End Class

End Class
