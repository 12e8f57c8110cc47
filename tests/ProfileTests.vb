''' <summary>
''' Integration tests of profile packages. They cover loading a folder that mixes text, binary and
''' legacy packages, resolving inherits within a package and across packages, and refusing
''' inheritance from a protected package. They also cover round trips through text and binary saves,
''' converting a legacy package, and generating track shapes along a path. Private helpers build a
''' legacy package's byte layout block by block and write it compressed. Most tests copy
''' sample.profile into a fresh folder, so the names, counts and textures they assert depend on that
''' sample. CheckTrackShape holds the expectations shared by a generated shape and that shape saved
''' and reloaded in both forms.
''' </summary>
Public Class ProfileTests

    ''' <summary>
    ''' A relative path, so the sample must be found in the test run's working directory.
    ''' </summary>
    Private Const Sample As String = "sample.profile"

    ''' <summary>
    ''' A second package: base and steep inherit within it, cross inherits the sample's plain.
    ''' </summary>
    Private Shared ReadOnly HillPackage() As String = {
        "package hill (",
        vbTab & "title ( Hills )",
        vbTab & "profile base (",
        vbTab & vbTab & "title ( Base )",
        vbTab & vbTab & "detail_levels (",
        vbTab & vbTab & vbTab & "detail_level near (",
        vbTab & vbTab & vbTab & vbTab & "detail_distance ( 200 )",
        vbTab & vbTab & vbTab & vbTab & "detail_quality ( 100 )",
        vbTab & vbTab & vbTab & vbTab & "object track ( origin ( 0 0.5 0 ) part ( bed ) )",
        vbTab & vbTab & vbTab & ")",
        vbTab & vbTab & ")",
        vbTab & ")",
        vbTab & "profile steep ( inherits ( base ) title ( Steep ) )",
        vbTab & "profile cross (",
        vbTab & vbTab & "inherits ( sample.plain )",
        vbTab & vbTab & "title ( ""Across packages"" )",
        vbTab & vbTab & "materials ( material rail ( image ( rusty.ace ) ) )",
        vbTab & ")",
        ")"}

    ''' <summary>
    ''' Unlike the certificate helper, this writes the byte count, which is two per character,
    ''' before the characters.
    ''' </summary>
    Private Shared Function DppString(ByVal id As UInteger, ByVal text As String) As Byte()
        Dim chars() As Byte = System.Text.Encoding.Unicode.GetBytes(text)
        Return Block(id, BitConverter.GetBytes(CUInt(chars.Length)), chars)
    End Function

    Private Shared Function DppVertex(ByVal x As Single, ByVal y As Single, ByVal u As Single, ByVal isBreak As Boolean) As Byte()
        ' The uv block holds u and a fixed second value of 0.5, which the conversion test reads
        ' back as V.
        Dim uv() As Byte = Block(44, Block(45, BitConverter.GetBytes(u), BitConverter.GetBytes(0.5F)))
        ' The trailing block with a single 1 byte is added only for a break vertex. Otherwise an
        ' empty array adds nothing.
        Return Block(43, BitConverter.GetBytes(x), BitConverter.GetBytes(y), BitConverter.GetBytes(0.0F), uv, If(isBreak, Block(31, {CByte(1)}), {}))
    End Function

    Private Shared Function DppObject(ByVal title As String, ByVal parent As String, ByVal part As String) As Byte()
        ' Four floats 0, 1, 0, 0. The conversion test expects the origin's Y to be 1.
        Dim origin() As Byte = Block(55, {0.0F, 1.0F, 0.0F, 0.0F}.SelectMany(Function(f) BitConverter.GetBytes(f)).ToArray)
        ' The parent is written as a string. track gets an empty parent and left_rail gets track,
        ' which the conversion test expects as a child of track.
        Return Block(52, DppString(4, title), DppString(53, parent), origin, Block(56, BitConverter.GetBytes(1UI), Block(57, DppString(4, part))))
    End Function

    ''' <summary>
    ''' An older package as MstsDppReader reads it, compressed after a 16-byte FF FE header that
    ''' holds its length at offset 8, with 4 bytes after the data. Returns the uncompressed data.
    ''' </summary>
    Private Shared Function WriteDpp(ByVal file As String) As Byte()
        ' Each value here reappears in LegacyPackageConvertsToAProfilePackage: the tag old, the
        ' title, the owner email, the url and the gauge 1.435.
        Dim head() As Byte = Block(2, DppString(3, "old"), DppString(4, "Old track"), DppString(5, "old@example.org"), DppString(7, "http://example.org/old"), Block(8, BitConverter.GetBytes(1.435F)))
        ' These are the same sixteen i·17 bytes as in the certificate test, expected in the text
        ' dump as the key 0011…eeff.
        Dim cert() As Byte = Block(10, DppString(4, "Old owner"), Block(6, Enumerable.Range(0, 16).Select(Function(i) CByte(i * 17)).ToArray))
        ' The count 1 is followed by one material whose values come back on the converted rail
        ' material: the image, the shader, the filter MipLinear, lighting -5, alpha test 1,
        ' z-buffer 2 and bias -0.5.
        Dim material() As Byte = Block(15, BitConverter.GetBytes(1UI), Block(18, DppString(4, "rail"), DppString(19, "TexDiff"), DppString(20, "MipLinear"), DppString(21, "rail.ace"), Block(22, BitConverter.GetBytes(-5)), Block(23, BitConverter.GetBytes(1UI)), Block(24, BitConverter.GetBytes(2UI)), Block(25, BitConverter.GetBytes(-0.5F))))
        ' There are three vertices and the second is flagged as a break, so the conversion splits
        ' them into runs of 2 and 1.
        Dim vertices() As Byte = Block(42, BitConverter.GetBytes(3UI), DppVertex(-0.8F, 0.2F, 0, False), DppVertex(-0.7F, 0.2F, 1, True), DppVertex(0.7F, 0.2F, 0, False))
        ' The single byte 3 shows in the text dump as unknown41 and loads as the smooth group. The
        ' floats 8.0 and 2.0 come back as the max segment length and the v scale.
        Dim extrusion() As Byte = Block(30, DppString(4, "left"), DppString(18, "rail"), Block(41, {CByte(3)}), Block(35, BitConverter.GetBytes(8.0F)), Block(38, BitConverter.GetBytes(1.0F)), Block(39, BitConverter.GetBytes(2.0F)), vertices)
        Dim parts() As Byte = Block(16, BitConverter.GetBytes(1UI), Block(26, DppString(4, "rails"), Block(29, BitConverter.GetBytes(1UI), extrusion)))
        Dim objects() As Byte = Block(51, BitConverter.GetBytes(2UI), DppObject("track", "", "rails"), DppObject("left_rail", "track", "rails"))
        ' A single level, near, with distance 250, quality 100 and the two objects.
        Dim levels() As Byte = Block(17, BitConverter.GetBytes(1UI), Block(58, DppString(4, "near"), Block(59, BitConverter.GetBytes(250.0F)), Block(60, {CByte(100)}), objects))
        Dim profile() As Byte = Block(13, DppString(3, "classic"), DppString(4, "Classic"), material, parts, levels)
        ' Everything nests inside block 1: the head, the certificate, and a list holding one
        ' profile.
        Dim data() As Byte = Block(1, head, cert, Block(12, BitConverter.GetBytes(1UI), profile))
        Dim header(15) As Byte
        ' Unlike the certificate file, this header starts with FF FE. Offset 8 again holds the
        ' uncompressed length.
        header(0) = &HFF : header(1) = &HFE
        BitConverter.GetBytes(CUInt(data.Length)).CopyTo(header, 8)
        ' Four zero bytes follow the packed data, where the certificate file had its checksum.
        System.IO.File.WriteAllBytes(file, header.Concat(Packed(data)).Concat({CByte(0), CByte(0), CByte(0), CByte(0)}).ToArray)
        ' The uncompressed bytes are returned so that the caller can compare them with the .bin
        ' dump that LoadDpp writes.
        Return data
    End Function

    <Fact>
    Public Sub FolderOfTextBinaryAndLegacyPackagesBuildsInheritance()
        Dim folder As String = NewFolder()
        ' The folder ends up with one text package, one binary package and one legacy package.
        System.IO.File.Copy(Sample, Path.Combine(folder, Sample))
        Dim hill As New PackageFile
        ' The hill package is loaded from text in another folder and saved into this one only in
        ' binary form.
        hill.Load(WriteUnicode(NewFolder(), "hill.profile", HillPackage))
        hill.SaveBinary(Path.Combine(folder, "hill.profile"))
        WriteDpp(Path.Combine(folder, "old.dpp"))

        Dim packages As New ProfilePackages
        packages.Load(folder)
        ' All three packages build, whatever their format.
        Assert.Equal(3, packages.NumBuilt)
        Assert.True(packages.isBuilt)
        Assert.True(packages.GetPackageById("hill").IsBinary)
        Assert.Equal("Classic", packages.GetProfileByRef("old.classic").Title.Title.value)
        ' A reference needs both a package and a profile joined by a point, so a bare package id
        ' or an unknown package gives Nothing.
        Assert.Null(packages.GetProfileByRef("sample"))
        Assert.Null(packages.GetProfileByRef("nothere.plain"))

        Dim wide As Profile = packages.GetProfileByRef("sample.wide")
        Assert.True(wide.IsBuilt)
        Assert.Equal("ballast_wide.ace", wide.Materials.Material("ballast").Image.ImageName.value)
        Assert.Equal("TexDiff", wide.Materials.Material("ballast").Shader.ShaderName.value)
        Assert.Equal("OptSpecular25", wide.Materials.Material("rail").Lighting.LightingMode.value)
        Assert.Equal(3, wide.Parts.Part("rails").Extrusion("left").Vertices(0).Vertex.Count)
        ' A flag block is kept as present or null, so AtStart exists while MirrorX was never
        ' given.
        Dim cap As Profile.PartEndShape = wide.Parts.Part("bed").EndShape("cap")
        Assert.False(cap.AtStart.IsNull)
        Assert.True(cap.MirrorX.IsNull)
        ' The level keys are expected in the order near, then far.
        Assert.Equal({"near", "far"}, wide.Lods.Lod.Keys.ToArray)
        Assert.Equal(50UI, wide.Lods.Lod("far").Quality.perc.value)

        Dim steep As Profile = packages.GetProfileByRef("hill.steep")
        Assert.True(steep.IsBuilt)
        ' steep has no detail_levels of its own, so its near object and its origin Y of 0.5 can
        ' only come from base.
        Dim track As Profile.LodObject = steep.Lods.Lod("near").LodObject
        Assert.False(track.Origin.IsNull)
        Assert.Equal(0.5F, track.Origin.Y.value)

        ' cross sets only rail's image itself. The filter, the four-vertex ballast and the far
        ' distance of 1500 come from sample.plain in the other package.
        Dim cross As Profile = packages.GetProfileByRef("hill.cross")
        Assert.True(cross.IsBuilt)
        Assert.Equal("rusty.ace", cross.Materials.Material("rail").Image.ImageName.value)
        Assert.Equal("MipLinear", cross.Materials.Material("rail").Filter.FilterName.value)
        Assert.Equal(4, cross.Parts.Part("bed").Extrusion("ballast").Vertices(0).Vertex.Count)
        Assert.Equal(1500.0F, cross.Lods.Lod("far").Distance.distance.value)
    End Sub

    <Fact>
    Public Sub BlockInheritsAndChainsThatWaitForALaterProfileAreMergedOnce()
        Dim folder As String = NewFolder()
        System.IO.File.Copy(Sample, Path.Combine(folder, Sample))
        ' An extrusion of two vertices, shared by hump and by fan's edge through inherits.
        Dim kerb As String = "extrusion kerb ( material ( ballast ) vertices ( vertex ( point ( 0 0 ) uv_point ( 0 0 ) ) vertex ( point ( 1 0 ) uv_point ( 1 0 ) ) ) )"
        ' Order matters here. hump and fan inherit from siding, which is defined after them, while
        ' shed inherits whole blocks and ramp inherits part by part.
        WriteUnicode(folder, "depot.profile", "package depot (",
            "profile shed ( title ( Shed ) materials ( inherits ( sample.plain ) ) parts ( inherits ( sample.plain ) ) detail_levels ( inherits ( sample.plain ) ) )",
            "profile ramp ( title ( Ramp ) materials ( inherits ( sample.plain ) ) parts ( part rails ( inherits ( sample.plain.rails ) ) part bed ( inherits ( sample.plain.bed ) ) ) detail_levels ( inherits ( sample.plain ) ) )",
            "profile hump ( title ( Hump ) parts ( part deck ( extrusion plank ( inherits ( siding.deck.rail ) ) " & kerb & " ) ) )",
            "profile fan ( title ( Fan ) parts ( part deck ( extrusion edge ( inherits ( hump.deck.kerb ) ) extrusion plank ( inherits ( siding.deck.rail ) ) ) ) )",
            "profile siding ( title ( Siding ) parts ( part deck ( extrusion rail ( inherits ( sample.plain.rails.left ) ) ) ) )",
            ")")
        Dim packages As New ProfilePackages
        packages.Load(folder)
        Assert.True(packages.isBuilt)

        Dim trackPath As New DynTrackPath
        trackPath.AddStraight(20)
        ' The point count of sample.plain along a 20 m straight is the baseline that both
        ' inheriting profiles must reproduce.
        Dim plainPoints As Integer = New ShapeGenerator().GenerateShape(packages.GetProfileByRef("sample.plain"), trackPath, "plain").shape.points.pointList.Count
        For Each name As String In {"depot.shed", "depot.ramp"}
            Dim built As Profile = packages.GetProfileByRef(name)
            Assert.True(built.IsBuilt)
            ' Inherited parts keep the source's order, rails then bed.
            Assert.Equal({"rails", "bed"}, built.Parts.Part.Keys.ToArray)
            Assert.Equal(4, built.Parts.Part("bed").Extrusion("ballast").Vertices.Single.Vertex.Count)
            Assert.Equal({"near", "far"}, built.Lods.Lod.Keys.ToArray)
            Assert.Equal(plainPoints, New ShapeGenerator().GenerateShape(built, trackPath, name).shape.points.pointList.Count)
        Next

        ' fan's edge is merged in the first pass, its plank only in the second, once siding is.
        Dim fan As Profile.ProfilePart = packages.GetProfileByRef("depot.fan").Parts.Part("deck")
        Assert.Equal(2, fan.Extrusion("edge").Vertices.Single.Vertex.Count)
        ' plank reaches sample.plain.rails.left through siding, hence that extrusion's 3 vertices.
        Assert.Equal(3, fan.Extrusion("plank").Vertices.Single.Vertex.Count)
        ' hump's plank waits on siding in the same way and must end up with the same vertices,
        ' merged a single time.
        Assert.Equal(3, packages.GetProfileByRef("depot.hump").Parts.Part("deck").Extrusion("plank").Vertices.Single.Vertex.Count)
    End Sub

    <Fact>
    Public Sub InheritingFromAProtectedPackageIsRefused()
        Dim folder As String = NewFolder()
        ' An empty protect block is enough to mark the package as protected.
        WriteUnicode(folder, "locked.profile", "package locked (", "protect ( )", "profile base ( title ( Base ) )", ")")
        WriteUnicode(folder, "user.profile", "package user (", "profile copy ( inherits ( locked.base ) title ( Copy ) )", ")")
        Dim packages As New ProfilePackages
        ' The refusal is reported with MsgBox, which throws where there is no display.
        Dim report As Exception = Assert.ThrowsAny(Of Exception)(Sub() packages.Load(folder))
        ' The stack trace ties the exception to the refusal report and not to some other failure.
        Assert.Contains("MsgBox", report.StackTrace)
        ' locked is built before the refusal, and only user's copy is left unbuilt.
        Assert.True(packages.GetProfileByRef("locked.base").IsBuilt)
        Assert.False(packages.GetProfileByRef("user.copy").IsBuilt)
        Assert.Equal(1, packages.NumBuilt)
    End Sub

    <Fact>
    Public Sub PackageSavesAsTextAndBinaryAndLoadsBackTheSame()
        Dim folder As String = NewFolder()
        Dim text As New PackageFile
        ' The sample is expected to report UT, while the binary save below reports CB.
        Assert.Equal("UT", text.GetFileType(Sample))
        Dim original As String = text.package.WriteToText()
        Assert.Contains("profile wide (", original)
        Dim plain As String = text.package.WriteToText("plain")
        ' The output begins as MstsUniWriter's header does for type "-": the FF FE mark and a bare
        ' line end, then the one profile asked for.
        Assert.StartsWith(ChrW(&HFEFF) & vbCrLf & "profile plain (", plain)
        Assert.DoesNotContain("wide", plain)

        text.SaveUnicode(Path.Combine(folder, "text.profile"))
        text.SaveBinary(Path.Combine(folder, "binary.profile"))
        Dim binary As New PackageFile
        Assert.Equal("CB", binary.GetFileType(Path.Combine(folder, "binary.profile")))
        binary.Load(Path.Combine(folder, "binary.profile"))
        Assert.True(binary.IsBinary)
        ' Reloading the binary save must give the same text as the original, character for
        ' character.
        Assert.Equal(original, binary.package.WriteToText())
        Dim again As New PackageFile
        again.Load(Path.Combine(folder, "text.profile"))
        Assert.Equal(original, again.package.WriteToText())
        ' The compressed form records the length of exactly the data it holds.
        Dim writer As New MstsBinWriter
        ' Writing the header and package again gives the uncompressed length to compare with the
        ' UInt32 at offset 2 of the saved file.
        writer.writeProfileHeader()
        writer.WriteParameter(text.package)
        Dim saved() As Byte = System.IO.File.ReadAllBytes(Path.Combine(folder, "binary.profile"))
        Assert.Equal(CUInt(writer.basestream.Length), BitConverter.ToUInt32(saved, 2))

        ' A parts block's drop is written, and an object's protect read, as the other blocks' are.
        Dim kept As New PackageFile
        ' Both blocks sit where a loader could drop them silently, so the text written back must
        ' still hold them.
        kept.Load(WriteUnicode(folder, "kept.profile", "package kept (", "profile a ( parts ( drop ( ) ) detail_levels ( detail_level near ( object track ( protect ( ) part ( bed ) ) ) ) )", ")"))
        Dim keptText As String = kept.package.WriteToText()
        Assert.Contains("drop ( )", keptText)
        Assert.Contains("part ( bed )", keptText)
    End Sub

    <Fact>
    Public Sub LegacyPackageConvertsToAProfilePackage()
        Dim file As String = Path.Combine(NewFolder(), "old.dpp")
        Dim data() As Byte = WriteDpp(file)
        Dim legacy As New PackageFile
        ' LoadDpp leaves a .bin copy of the uncompressed data and a UTF-16 .txt dump beside the
        ' file.
        legacy.LoadDpp(file)
        Assert.Equal(data, System.IO.File.ReadAllBytes(file & ".bin"))
        Assert.Contains("Old track", System.IO.File.ReadAllText(file & ".txt", System.Text.Encoding.Unicode))
        Dim written As String = System.IO.File.ReadAllText(file & ".txt", System.Text.Encoding.Unicode)
        Assert.Contains("key ( 00112233445566778899aabbccddeeff )", written)
        Assert.Contains("unknown41 ( 03 )", written)
        ' An extrusion holding unknown41, as that text does, reads back.
        Dim reader As New MstsUniReader
        ' The text starts with the byte-order mark, and the header characters passed are "-" and a
        ' zero character.
        reader.OpenReadBytes("extrusion.txt", "-"c, ChrW(0), System.Text.Encoding.Unicode.GetBytes(ChrW(&HFEFF) & "extrusion ( unknown41 ( 03 ) uscale ( 1 ) )"))
        Dim extrusion As New dppPackage.dppExtrusion
        reader.ReadParameter(reader.PeekStart, extrusion)
        Assert.Empty(reader.errors.errorList)
        ' The unknown41 value must land in the extrusion's smooth group with no errors.
        Assert.Equal(CByte(3), extrusion.smoothGroup.group.value)

        Dim package As ProfilePackage = legacy.package
        Assert.Equal("old", package.Tag)
        Assert.Equal("Old track", package.title.title.value)
        Assert.Equal("old@example.org", package.ownerEmail.email.value)
        Assert.Equal("http://example.org/old", package.url.url.value)
        Dim classic As Profile = package.GetProfileById("classic")
        Assert.Equal("Classic", classic.Title.Title.value)
        ' The gauge is held as a string, so it is parsed before it is compared.
        Assert.Equal(1.435F, Single.Parse(classic.Gauge.Gauge.value))
        Dim rail As Profile.ProfileMaterial = classic.Materials.Material("rail")
        Assert.Equal("rail.ace", rail.Image.ImageName.value)
        Assert.Equal("MipLinear", rail.Filter.FilterName.value)
        Assert.Equal(-5, rail.Lighting.ToInt)
        Assert.Equal(1UI, CUInt(rail.AlphaTestMode.ToUint))
        Assert.Equal(2UI, rail.ZbufferMode.ToUint)
        Assert.Equal(-0.5F, rail.MipMapLodBias.Bias.value)
        Dim left As Profile.PartExtrusion = classic.Parts.Part("rails").Extrusion("left")
        Assert.Equal("rail", left.Material.MatName.value)
        Assert.Equal(2.0F, left.VScale.Length.value)
        Assert.Equal(8.0F, left.MaxSegLength.Length.value)
        Assert.Equal(CByte(3), left.SmoothGroup.Group.value)
        ' The break ends the first run of vertices after the second one.
        Assert.Equal({2, 1}, left.Vertices.Select(Function(v) v.Vertex.Count).ToArray)
        ' The third vertex, at x 0.7, opens the second run.
        Assert.Equal(0.7F, left.Vertices(1).Vertex(0).X)
        ' V is the fixed 0.5 that DppVertex writes for every vertex.
        Assert.Equal(0.5F, left.Vertices(0).Vertex(1).V)
        Dim near As Profile.ProfileDetailLevel = classic.Lods.Lod("near")
        Assert.Equal(250.0F, near.Distance.distance.value)
        Assert.Equal(100UI, near.Quality.perc.value)
        Assert.Equal("track", near.LodObject.Tag)
        Assert.Equal(1.0F, near.LodObject.Origin.Y.value)
        ' left_rail is reached as a child of track, and its part keeps the name rails.
        Assert.Equal("rails", near.LodObject.Children("left_rail").Part.Single.PartName.value)

        ' Saved as text, the converted package reads back with the same codes, and a shape from
        ' it carries them, cut into the extrusion's own 8 m segments.
        Dim text As String = Path.Combine(NewFolder(), "old.profile")
        legacy.SaveUnicode(text)
        Dim again As New PackageFile
        again.Load(text)
        Dim straight As New DynTrackPath
        ' With the extrusion's 8 m segments, a 16 m straight gives the rings at z 0, 8 and 16 that
        ' are asserted below.
        straight.AddStraight(16)
        Dim shape As MstsShape = New ShapeGenerator().GenerateShape(again.package.GetProfileById("classic"), straight, "old.classic").shape
        ' Each state must carry the single converted value, so Distinct leaves one element.
        Assert.Equal({-5}, shape.vtx_states.vtx_state.Select(Function(v) v.lightMatIdx.value).Distinct.ToArray)
        Assert.Equal({1UI}, shape.prim_states.prim_state.Select(Function(p) p.alphaTestMode.value).Distinct.ToArray)
        Assert.Equal({2UI}, shape.prim_states.prim_state.Select(Function(p) p.zBufMode.value).Distinct.ToArray)
        Assert.Equal({0.0F, 8.0F, 16.0F}, shape.points.pointList.Select(Function(p) p.z.value).Distinct.OrderBy(Function(z) z).ToArray)
    End Sub

    <Fact>
    Public Sub ShapeIsGeneratedAlongAStraightAndACurve()
        Dim folder As String = NewFolder()
        System.IO.File.Copy(Sample, Path.Combine(folder, Sample))
        Dim packages As New ProfilePackages
        packages.Load(folder)
        Dim trackPath As New DynTrackPath
        trackPath.AddStraight(20)
        trackPath.AddCurve(100, 10)
        Dim generator As New ShapeGenerator
        ' sample.plain is the reference given, and it reappears as the tag prefix checked in
        ' CheckTrackShape.
        Dim generated As ShapeFile = generator.GenerateShape(packages.GetProfileByRef("sample.plain"), trackPath, "sample.plain")
        CheckTrackShape(generated.shape)

        generated.SaveUnicode(Path.Combine(folder, "track-text.s"))
        generated.SaveBinary(Path.Combine(folder, "track.s"))
        For Each name As String In {"track-text.s", "track.s"}
            Dim written As New ShapeFile
            written.Load(Path.Combine(folder, name))
            CheckTrackShape(written.shape)
            ' Both saved forms must load back with every point.
            Assert.Equal(generated.shape.points.pointList.Count, written.shape.points.pointList.Count)
        Next
    End Sub

    <Fact>
    Public Sub ShapeGenerationSkipsEmptyLevelsAndKeepsItsSpacing()
        Dim folder As String = NewFolder()
        ' The none level has an empty object, and the near level holds a 0.25 m strip and posts
        ' every 10 m.
        WriteUnicode(folder, "gen.profile", "package gen (", "profile rules (",
            "materials ( material m ( image ( m.ace ) shader_name ( TexDiff ) texture_filter_name ( MipLinear ) ) )",
            "parts (",
            "part fine ( extrusion strip ( material ( m ) u_scale ( 1 ) v_scale ( 1 ) max_seg_len ( 0.25 ) vertices ( vertex ( point ( 0 0 ) uv_point ( 0 0 ) ) vertex ( point ( 1 0 ) uv_point ( 1 0 ) ) ) ) )",
            "part posts ( shape_array post ( material ( m ) interval ( 10 ) offset ( 0 ) vertices ( vertex ( point ( 0 0 0 ) uv_point ( 0 0 ) ) vertex ( point ( 0 1 0 ) uv_point ( 0 1 ) ) vertex ( point ( 0.1 0 0 ) uv_point ( 1 0 ) ) ) ) )",
            ")",
            "detail_levels (",
            "detail_level none ( detail_distance ( 100 ) detail_quality ( 100 ) object track ( ) )",
            "detail_level near ( detail_distance ( 300 ) detail_quality ( 100 ) object track ( sub_object_id ( 1 ) part ( fine ) part ( posts ) ) )",
            ")", ")", ")")
        Dim packages As New ProfilePackages
        packages.Load(folder)
        Dim trackPath As New DynTrackPath
        ' The lengths are 23 m straight, then 100·π/18 ≈ 17.45 m of curve, then 20 m straight.
        trackPath.AddStraight(23)
        trackPath.AddCurve(100, 10)
        trackPath.AddStraight(20)
        Dim shape As MstsShape = New ShapeGenerator().GenerateShape(packages.GetProfileByRef("gen.rules"), trackPath, "gen.rules").shape

        ' The first level has nothing in it and is left out; the next one stays.
        Dim levels = shape.lod_controls.lod_control(0).distance_levels.distance_level.Values
        ' The empty first level is dropped, so only the 300 m distance is left.
        Assert.Equal({300.0F}, levels.Select(Function(l) l.distance_level_header.dlevel_selection.distance.value).ToArray)
        ' Posts stand every 10 m of the 63.45 m path, across both joints and around the curve.
        Dim points = shape.points.pointList
        ' Only the post's top vertex has y = 1, so each post gives one point.
        Dim posts = points.Where(Function(p) p.y.value = 1).OrderBy(Function(p) p.z.value).ToArray
        Assert.Equal(7, posts.Length)
        ' The first post stands at the path's start.
        Assert.Equal({0.0F, 0.0F}, {posts(0).x.value, posts(0).z.value})
        For i As Integer = 1 To posts.Length - 1
            ' Around the curve a 10 m arc at radius 100 has a chord of 2·100·sin(0.05) ≈ 9.996,
            ' which still rounds to 10 at two decimals.
            Assert.Equal(10, Math.Sqrt((posts(i).x.value - posts(i - 1).x.value) ^ 2 + (posts(i).z.value - posts(i - 1).z.value) ^ 2), 2)
        Next
        ' Segments of 0.25 m: 93 edges along the first straight.
        Assert.Equal(93, points.Where(Function(p) p.x.value = 1).Select(Function(p) p.z.value).Distinct.Count)
    End Sub

    Private Shared Sub CheckTrackShape(ByVal shape As MstsShape)
        ' The path is 20 + 100·π/18 ≈ 37.45 m, and its integer part, 37, is what the near distance
        ' grows by.
        Dim levels = shape.lod_controls.lod_control(0).distance_levels.distance_level.Values
        ' The first level gains half the path length, rounded: 300 + 37 \ 2.
        Assert.Equal({318.0F, 1500.0F}, levels.Select(Function(l) l.distance_level_header.dlevel_selection.distance.value).ToArray)
        ' Near: rails 4 + 10 segments of 2 strips, ballast 2 + 5 of 3 strips, a cap at each end.
        ' Far at half quality: ballast 1 + 2 segments, and the caps.
        Assert.Equal({158, 22}, levels.Select(Function(l) l.sub_objects.sub_object.Values.Sum(Function(s) CInt(s.primitives.VertexCount))).ToArray)
        ' All of each level's geometry is expected in a single sub-object.
        Assert.Equal({1, 1}, levels.Select(Function(l) l.sub_objects.sub_object.Count).ToArray)
        ' The single matrix is tagged with the name given to GenerateShape followed by the object
        ' name.
        Assert.Equal("sample.plain.track", shape.matrices.matrix.Single.Tag)
        ' Images appear in material order, rail before ballast.
        Assert.Equal({"rail.ace", "ballast.ace"}, shape.images.image.Select(Function(i) i.image_name.value).ToArray)

        Dim points = shape.points.pointList
        ' The left rail's vertex at x -0.79, y 0.2 appears at the very start of the path.
        Assert.Contains(points, Function(p) p.x.value = -0.79F And p.y.value = 0.2F And p.z.value = 0)
        ' Along the straight, the left rail's two faces meet at its top, where the normal is the
        ' even sum of both: straight up.
        Dim top = levels.First.sub_objects.sub_object.Values.Single.vertices.vertex.Where(Function(v) points(v.pointIdx.value).x.value = -0.75F And points(v.pointIdx.value).y.value = 0.35F And points(v.pointIdx.value).z.value > 0 And points(v.pointIdx.value).z.value < 20).ToArray
        ' The check needs at least one match, or the loop below would pass without checking
        ' anything.
        Assert.NotEmpty(top)
        For Each v In top
            Dim n = shape.normals.vector(v.normalIdx.value)
            ' Exact equality, so the two face normals must cancel sideways without rounding
            ' residue.
            Assert.Equal({0.0F, 1.0F, 0.0F}, {n.x.value, n.y.value, n.z.value})
        Next
        ' The ballast's left edge at the end of the curve: 98 m from its centre, turned 10 degrees.
        Dim endX As Double = -100 + 98 * Math.Cos(Math.PI / 18)
        ' The curve's centre sits at x -100 on the line z 20. At the curve's start the same
        ' formula gives x = -2, the ballast edge 2 m left of the centre line.
        Dim endZ As Double = 20 + 98 * Math.Sin(Math.PI / 18)
        Assert.Contains(points, Function(p) Math.Abs(p.x.value - endX) < 0.001 And p.y.value = 0 And Math.Abs(p.z.value - endZ) < 0.001)
        ' Every point of the shape must lie within the first bounding sphere.
        Dim sphere = shape.volumes.volSpheres(0)
        For Each p In points
            Dim dx As Double = p.x.value - sphere.vector.x.value
            Dim dy As Double = p.y.value - sphere.vector.y.value
            Dim dz As Double = p.z.value - sphere.vector.z.value
            Assert.True(Math.Sqrt(dx * dx + dy * dy + dz * dz) <= sphere.radius.value)
        Next
    End Sub

End Class
