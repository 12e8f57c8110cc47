''' <summary>
''' Round-trip tests for the simulator's text files and their binary forms. Each test writes its
''' input into a fresh temp folder, loads it with a file class or directly with MstsUniReader, saves
''' it as text or binary, loads the saved file again and checks field values, so later steps depend
''' on earlier saves and must run in order. The reader tests call OpenRead, then ReadParameter from
''' PeekStart, then inspect the reader's errors list. An unexpected or mismatched block is recorded
''' there as text naming the block, its parent and the file. A bad count or a binary shape cut short
''' makes the load throw by way of MsgBox.
''' </summary>
Public Class TextFormTests

    <Fact>
    Public Sub RouteFileLoadsSavesAndLoadsBack()
        Dim folder As String = NewFolder()
        ' The header line and the blank line after it come first. The route body then covers a
        ' nested block (Environment), a string joined with +, a flag field written with eight
        ' digits and a four-number RouteStart.
        Dim file As String = WriteUnicode(folder, "lakeside.trk",
            "SIMISA@@@@@@@@@@JINX0r0t______", "",
            "Tr_RouteFile (",
            vbTab & "RouteID ( Lakeside )",
            vbTab & "Name ( ""Lakeside Line"" )",
            vbTab & "Description ( ""Along the lake, then "" + ""up the hill."" )",
            vbTab & "FileName ( lakeside )",
            vbTab & "Electrified ( 00000001 )",
            vbTab & "OverheadWireHeight ( 6.1 )",
            vbTab & "SpeedLimit ( 44.704 )",
            vbTab & "Environment (",
            vbTab & vbTab & "SpringClear ( sun.env )",
            vbTab & vbTab & "WinterSnow ( snow.env )",
            vbTab & ")",
            vbTab & "RouteStart ( -6131 14888 -211.5 442.25 )",
            vbTab & "MilepostUnitsKilometers ( )",
            ")")
        Dim route As New RouteFile
        ' LoadUnicode keeps the path it read from, and the SaveUnicode call with no argument below
        ' writes back to that path.
        route.LoadUnicode(file)
        Assert.Equal("lakeside", route.GetFileName)
        ' With no name it saves over the file it loaded.
        System.IO.File.WriteAllText(file, "")
        ' The file was emptied just before, so anything the next assertion finds was written by
        ' this save and not left over from the input.
        route.SaveUnicode()
        ' The saved text must open with the same header line the input had, ended by CR LF.
        Assert.StartsWith(ChrW(&HFEFF) & "SIMISA@@@@@@@@@@JINX0r0t______" & vbCrLf, System.IO.File.ReadAllText(file, System.Text.Encoding.Unicode))

        Dim back As New RouteFile
        back.LoadUnicode(file)
        ' Tr_RouteFile holds the parsed blocks, and each block keeps its values in fields read
        ' through .value.
        Dim r As MstsRouteFile = back.Tr_RouteFile
        Assert.Equal("Lakeside", r.RouteId.Id.value)
        Assert.Equal("Lakeside Line", r.RouteName.RouteName.value)
        ' The two quoted parts joined by + become one string on load and stay one string through
        ' the save: "Along the lake, then " + "up the hill." gives the asserted text.
        Assert.Equal("Along the lake, then up the hill.", r.Description.Description.value)
        ' The eight-digit flag field 00000001 reads back as the unsigned value 1.
        Assert.Equal(1UI, r.Electrified.Flags.value)
        Assert.Equal(6.1F, r.OverheadWireHeight.Height.value)
        Assert.Equal(44.704F, r.SpeedLimit.Limit.value)
        Assert.Equal("sun.env", r.Environment.SpringClear.EnvFile.value)
        Assert.Equal("snow.env", r.Environment.WinterSnow.EnvFile.value)
        ' Of the four RouteStart numbers, the first lands in TileX and the fourth in Y.
        Assert.Equal(-6131, r.RouteStart.TileX.value)
        Assert.Equal(442.25F, r.RouteStart.Y.value)
        ' The file name survives the save and the reload.
        Assert.Equal("lakeside", back.GetFileName)
    End Sub

    <Fact>
    Public Sub ShapeDataLoadsSavesAndLoadsBack()
        Dim folder As String = NewFolder()
        Dim file As String = WriteUnicode(folder, "oak.sd",
            "SIMISA@@@@@@@@@@JINX0t0t______", "",
            "shape ( oak.s",
            vbTab & "ESD_Detail_Level ( 2 )",
            vbTab & "ESD_Alternative_Texture ( 1 )",
            vbTab & "ESD_No_Visual_Obstruction ( )",
            ")")
        Dim data As New ShapeDataFile("")
        data.LoadUnicode(file)
        ' GetFileName gives the name after the shape tag, oak.s, not the name of the .sd file
        ' itself.
        Assert.Equal("oak.s", data.GetFileName)
        Dim saved As String = Path.Combine(folder, "saved.sd")
        data.SaveUnicode(saved)
        Dim text As String = System.IO.File.ReadAllText(saved, System.Text.Encoding.Unicode)
        ' The empty ESD_No_Visual_Obstruction block is not checked here; only the two blocks with
        ' values must appear in the saved text.
        Assert.Contains("ESD_Detail_Level ( 2 )", text)
        Assert.Contains("ESD_Alternative_Texture ( 1 )", text)

        Dim back As New ShapeDataFile("")
        back.LoadUnicode(saved)
        Assert.Equal("oak.s", back.GetFileName)
        Dim again As String = Path.Combine(folder, "again.sd")
        back.SaveUnicode(again)
        ' Saving the reloaded data gives exactly the same text, so a second round trip changes
        ' nothing.
        Assert.Equal(text, System.IO.File.ReadAllText(again, System.Text.Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub AliasesLoadFromAFolderAndSaveBack()
        Dim folder As String = NewFolder()
        ' These alias files have no header line.
        WriteUnicode(folder, "trees.aliases",
            "aliases trees (",
            vbTab & "title ( ""Tree shapes"" )",
            vbTab & "subfolder ( flora )",
            vbTab & "alias ( Oak oak_summer )",
            vbTab & "alias ( pine.s pine_2.s )",
            ")")
        WriteUnicode(folder, "signs.aliases",
            "aliases signs (",
            vbTab & "alias ( stop stop_sign )",
            ")")
        Dim all As New Aliases
        ' Aliases.Load is given the folder, not a file, and picks up both files written into it.
        all.Load(folder)
        ' fList holds one entry per file, keyed by the tag after aliases (trees, signs).
        Assert.Equal(2, all.fList.Count)
        ' The lookup ignores case and matches a name with .s added, so the alias Oak is found as
        ' OAK.s.
        Assert.True(all.checkAliasExists("trees", "OAK.s"))
        Assert.True(all.checkAliasExists("trees", "pine.s"))
        ' Aliases are looked up per file, so stop.s, which signs defines, is not found under
        ' trees.
        Assert.False(all.checkAliasExists("trees", "stop.s"))
        Assert.True(all.checkAliasExists("signs", "stop.s"))

        Dim trees As AliasesFile = all.fList("trees")
        Assert.Equal("Tree shapes", trees.aliases.Title.Title.value)
        Dim saved As String = Path.Combine(folder, "saved.txt")
        ' The file is saved under a .txt name, and AliasesFile.Load reads it by its path, so the
        ' reload does not rely on the .aliases extension.
        trees.SaveUnicode(saved)
        Dim back As New AliasesFile
        back.Load(saved)
        Assert.Equal("trees", back.aliases.Tag)
        Assert.Equal("flora", back.aliases.SubFolder.Folder.value)
        ' Items is keyed by the lower-cased name with .s added, and the alias target gains .s too:
        ' the line Oak oak_summer is stored under oak.s as oak_summer.s.
        Assert.Equal("oak_summer.s", back.aliases.Items("oak.s").AliasName.value)
        ' pine.s pine_2.s already carries the extension and makes the second of the two items.
        Assert.Equal(2, back.aliases.Items.Count)
    End Sub

    <Fact>
    Public Sub TextureLoadsFromTextAndCompressedBinary()
        Dim folder As String = NewFolder()
        ' A texture in text form whose only child is a shape_header block.
        Dim file As String = WriteUnicode(folder, "plain.ace", "SIMISA@@@@@@@@@@JINX0s1t______", "", "texture (", vbTab & "shape_header ( 00000000 00000000 )", ")")
        Dim ace As New AceFile
        ' The shape header is read past, so the load ends.
        Assert.True(System.Threading.Tasks.Task.Run(Sub() ace.Load(file)).Wait(TimeSpan.FromSeconds(30)))
        Assert.False(ace.texture.IsNull)
        Dim text As String = Path.Combine(folder, "text.ace")
        Dim binary As String = Path.Combine(folder, "binary.ace")
        ace.SaveUnicode(text)
        ' The same texture is written in both forms so that each form can be loaded back below.
        ace.SaveBinary(binary)
        ' The binary save opens with the eight ASCII characters SIMISA@F, where the text input's
        ' header has SIMISA@@.
        Assert.Equal("SIMISA@F", System.Text.Encoding.ASCII.GetString(System.IO.File.ReadAllBytes(binary), 0, 8))

        Dim fromText As New AceFile
        fromText.Load(text)
        Assert.False(fromText.texture.IsNull)
        Assert.Equal("texture", fromText.texture.Name)
        Dim fromBinary As New AceFile
        ' The dump file's name is resolved against the current directory and deleted first, so the
        ' check after the load can only find a file that this binary load wrote.
        Dim dump As String = Path.Combine(Directory.GetCurrentDirectory(), "draberio_track1.bin")
        System.IO.File.Delete(dump)
        fromBinary.Load(binary)
        Assert.False(fromBinary.texture.IsNull)
        ' Loading writes nothing into the working folder.
        Assert.False(System.IO.File.Exists(dump))
        ' The block name texture survives the trip through the binary form.
        Assert.Equal("texture", fromBinary.texture.Name)
    End Sub

    ''' <summary>
    ''' A small text shape: one triangle in one sub-object of one detail level.
    ''' </summary>
    Private Shared ReadOnly SmallShape() As String = {
            "SIMISA@@@@@@@@@@JINX0s1t______", "",
            "shape (",
            vbTab & "shape_header ( 00000000 00000000 )",
            vbTab & "volumes ( 1",
            vbTab & vbTab & "vol_sphere (",
            vbTab & vbTab & vbTab & "vector ( 0.5 0.5 0 ) 1.5",
            vbTab & vbTab & ")",
            vbTab & ")",
            vbTab & "shader_names ( 1",
            vbTab & vbTab & "named_shader ( TexDiff )",
            vbTab & ")",
            vbTab & "texture_filter_names ( 1",
            vbTab & vbTab & "named_filter_mode ( MipLinear )",
            vbTab & ")",
            vbTab & "points ( 3",
            vbTab & vbTab & "point ( 0 0 0 )",
            vbTab & vbTab & "point ( 1 0 0 )",
            vbTab & vbTab & "point ( 0 1 0 )",
            vbTab & ")",
            vbTab & "uv_points ( 3",
            vbTab & vbTab & "uv_point ( 0 0 )",
            vbTab & vbTab & "uv_point ( 1 0 )",
            vbTab & vbTab & "uv_point ( 0 1 )",
            vbTab & ")",
            vbTab & "normals ( 1",
            vbTab & vbTab & "vector ( 0 0 -1 )",
            vbTab & ")",
            vbTab & "sort_vectors ( 1",
            vbTab & vbTab & "vector ( 0.5 0.5 0 )",
            vbTab & ")",
            vbTab & "colours ( 0 )",
            vbTab & "matrices ( 1",
            vbTab & vbTab & "matrix MAIN ( 1 0 0 0 1 0 0 0 1 0 0.25 0 )",
            vbTab & ")",
            vbTab & "images ( 1",
            vbTab & vbTab & "image ( rail.ace )",
            vbTab & ")",
            vbTab & "textures ( 1",
            vbTab & vbTab & "texture ( 0 0 -3 ff000000 )",
            vbTab & ")",
            vbTab & "light_materials ( 0 )",
            vbTab & "light_model_cfgs ( 1",
            vbTab & vbTab & "light_model_cfg ( 00000000",
            vbTab & vbTab & vbTab & "uv_ops ( 1",
            vbTab & vbTab & vbTab & vbTab & "uv_op_copy ( 1 0 )",
            vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & ")",
            vbTab & ")",
            vbTab & "vtx_states ( 1",
            vbTab & vbTab & "vtx_state ( 00000000 0 -5 0 00000002 )",
            vbTab & ")",
            vbTab & "prim_states ( 1",
            vbTab & vbTab & "prim_state Rail ( 00000000 0",
            vbTab & vbTab & vbTab & "tex_idxs ( 1 0 ) 0 0 1 0 1",
            vbTab & vbTab & ")",
            vbTab & ")",
            vbTab & "lod_controls ( 1",
            vbTab & vbTab & "lod_control (",
            vbTab & vbTab & vbTab & "distance_levels_header ( 0 )",
            vbTab & vbTab & vbTab & "distance_levels ( 1",
            vbTab & vbTab & vbTab & vbTab & "distance_level (",
            vbTab & vbTab & vbTab & vbTab & vbTab & "distance_level_header (",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "dlevel_selection ( 2000 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "hierarchy ( 1 -1 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & "sub_objects ( 1",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "sub_object (",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "sub_object_header ( 00000400 -1 -1 000001d2 000001c4",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "geometry_info ( 1 1 0 3 0 0 1 0 0 0",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "geometry_nodes ( 1",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "geometry_node ( 1 0 1 0 0",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "cullable_prims ( 1 1 3 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "geometry_node_map ( 1 0 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "subobject_shaders ( 1 0 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "subobject_light_cfgs ( 1 0 ) 0",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertices ( 3",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex ( 00000000 0 0 ffffffff ff000000",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_uvs ( 1 0 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex ( 00000000 1 0 ffffffff ff000000",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_uvs ( 1 1 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex ( 00000000 2 0 ffffffff ff000000",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_uvs ( 1 2 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_sets ( 1",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_set ( 0 0 3 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "primitives ( 2",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "prim_state_idx ( 0 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "indexed_trilist (",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "vertex_idxs ( 3 0 1 2 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "normal_idxs ( 1 0 3 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "flags ( 1 00000000 )",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & vbTab & ")",
            vbTab & vbTab & ")",
            vbTab & ")",
            ")"}

    <Fact>
    Public Sub ShapeLoadsFromTextAndSavesAsTextAndCompressedBinary()
        Dim folder As String = NewFolder()
        ' WriteUnicode takes the lines of SmallShape as its ParamArray.
        Dim file As String = WriteUnicode(folder, "small.s", SmallShape)
        Dim shape As New ShapeFile
        shape.Load(file)
        CheckSmallShape(shape.shape)
        Dim text As String = Path.Combine(folder, "text.s")
        Dim binary As String = Path.Combine(folder, "binary.s")
        shape.SaveUnicode(text)
        shape.SaveBinary(binary)

        Dim fromText As New ShapeFile
        fromText.Load(text)
        CheckSmallShape(fromText.shape)
        Dim fromBinary As New ShapeFile
        ' Opened for reading only, so a file that another reader holds open loads too.
        Using New FileStream(binary, FileMode.Open, FileAccess.Read, FileShare.Read)
            fromBinary.Load(binary)
        End Using
        CheckSmallShape(fromBinary.shape)
        ' The binary form without compression, as SaveBinary writes it before Compress.
        Dim plainWriter As New MstsBinWriter
        ' The header characters s and 1 are the same pair that the reader test below passes to
        ' OpenRead for this shape.
        plainWriter.WriteHeader("s"c, "1"c)
        plainWriter.WriteParameter(shape.shape)
        ' Loading plain.s checks that the loader reads an uncompressed binary shape as well as the
        ' compressed one.
        plainWriter.WriteToFile(Path.Combine(folder, "plain.s"))
        Dim fromPlain As New ShapeFile
        fromPlain.Load(Path.Combine(folder, "plain.s"))
        CheckSmallShape(fromPlain.shape)
        Dim again As String = Path.Combine(folder, "again.s")
        fromBinary.SaveUnicode(again)
        ' The text saved after the binary load equals the text saved after the text load, so the
        ' binary form keeps everything the text form writes.
        Assert.Equal(System.IO.File.ReadAllText(text), System.IO.File.ReadAllText(again))

        ' A compressed text shape is not read, so a save with no name still goes to the file the
        ' held shape came from.
        Dim packed As String = WriteUnicode(folder, "packed.s", "SIMISA@F@@@@@@@@JINX0s1t______", "")
        ' These bytes are kept to show below that the save left this file alone.
        Dim packedBytes() As Byte = System.IO.File.ReadAllBytes(packed)
        fromText.Load(packed)
        fromText.SaveUnicode()
        Assert.Equal(packedBytes, System.IO.File.ReadAllBytes(packed))
        ' text.s was rewritten by the save and still matches again.s, so the held shape came
        ' through the load of packed.s unchanged.
        Assert.Equal(System.IO.File.ReadAllText(again), System.IO.File.ReadAllText(text))

        ' A shape that fails to parse is reported: a count that is no number, and a binary shape
        ' cut off inside a string.
        Dim bad As String = WriteUnicode(folder, "bad.s", SmallShape.Select(Function(l) l.Replace("points ( 3", "points ( three")).ToArray)
        ' ThrowsAny passes for any exception type. The stack trace must run through MsgBox, so the
        ' failure is reported through the message box.
        Assert.Contains("MsgBox", Assert.ThrowsAny(Of Exception)(Sub() Call New ShapeFile().Load(bad)).StackTrace)
        Dim plainBytes() As Byte = System.IO.File.ReadAllBytes(Path.Combine(folder, "plain.s"))
        Dim shader() As Byte = System.Text.Encoding.Unicode.GetBytes("TexDiff")
        ' Finds the first offset of TexDiff in UTF-16 form (7 characters, 14 bytes) within the
        ' uncompressed binary. If the name were absent, First would throw and the test would fail
        ' here.
        Dim cut As Integer = Enumerable.Range(0, plainBytes.Length).First(Function(i) plainBytes.Skip(i).Take(shader.Length).SequenceEqual(shader))
        ' Keeping only the bytes before that offset drops the shader name and everything after it.
        System.IO.File.WriteAllBytes(Path.Combine(folder, "cut.s"), plainBytes.Take(cut).ToArray)
        Assert.Contains("MsgBox", Assert.ThrowsAny(Of Exception)(Sub() Call New ShapeFile().Load(Path.Combine(folder, "cut.s"))).StackTrace)
    End Sub

    ''' <summary>
    ''' Spot-checks one value from most parts of SmallShape, so a field that loses its value on any
    ''' load or save path shows up. It is called for the text load, the compressed binary load and
    ''' the uncompressed binary load.
    ''' </summary>
    Private Shared Sub CheckSmallShape(ByVal shape As MstsShape)
        Assert.Equal(3, shape.points.pointList.Count)
        Assert.Equal(1.0F, shape.points.pointList(1).x.value)
        Assert.Equal(3, shape.uv_points.uv_point.Count)
        Assert.Equal(-1.0F, shape.normals.vector(0).z.value)
        Assert.Equal("MAIN", shape.matrices.matrix(0).Tag)
        ' The twelve matrix numbers fill four rows of three, so the eleventh, 0.25, is the second
        ' value of the fourth row, m42.
        Assert.Equal(0.25F, shape.matrices.matrix(0).m42.value)
        Assert.Equal("rail.ace", shape.images.image(0).image_name.value)
        ' In texture ( 0 0 -3 ff000000 ) the third number is the mip-map LOD bias, and the hex
        ' value is the border colour &HFF000000.
        Assert.Equal(-3.0F, shape.textures.texture(0).mipMapLODBias.value)
        Assert.Equal(&HFF000000UI, shape.textures.texture(0).borderColour.value)
        Assert.Equal("Rail", shape.prim_states.prim_state(0).Tag)
        Assert.Equal(1UI, shape.prim_states.prim_state(0).alphaTestMode.value)
        ' The radius is the number after the vector inside vol_sphere, 1.5.
        Assert.Equal(1.5F, shape.volumes.volSpheres(0).radius.value)
        ' distance_level and sub_object are collections read through Values, and Single fails
        ' unless exactly one was loaded.
        Dim level = shape.lod_controls.lod_control(0).distance_levels.distance_level.Values.Single
        Assert.Equal(2000.0F, level.distance_level_header.dlevel_selection.distance.value)
        Dim subObject = level.sub_objects.sub_object.Values.Single
        Assert.Equal(&H400UI, subObject.sub_object_header.flags.value)
        Assert.Equal(3, subObject.vertices.vertex.Count)
        ' In vertex ( 00000000 2 0 ... ) the second number is the point index, 2.
        Assert.Equal(2UI, subObject.vertices.vertex(2).pointIdx.value)
        ' The leading count is not kept in the list: vertex_uvs ( 1 2 ) gives just {2}.
        Assert.Equal({2UI}, subObject.vertices.vertex(2).vertex_uvs.uvIdxs.Select(Function(i) i.value).ToArray)
        ' subobject_light_cfgs ( 1 0 ) gives {0}; the 0 after its closing bracket is not part of
        ' the list.
        Assert.Equal({0UI}, subObject.sub_object_header.subobject_light_cfgs.lightCfgIdxs.Select(Function(i) i.value).ToArray)
        Dim trilist = subObject.primitives.prim_item(0).indexed_trilist
        ' vertex_idxs ( 3 0 1 2 ) likewise drops the count 3 and keeps 0, 1 and 2.
        Assert.Equal({0UI, 1UI, 2UI}, trilist.vertex_idxs.idxs.Select(Function(i) i.value).ToArray)
    End Sub

    <Fact>
    Public Sub UnexpectedChildIsRecordedOnceAndLoadingStops()
        Dim folder As String = NewFolder()
        ' The route has a child under Environment that the parser does not expect, followed by an
        ' Era block whose value is 2.
        Dim route As String = WriteUnicode(folder, "odd.trk",
            "SIMISA@@@@@@@@@@JINX0r0t______", "",
            "Tr_RouteFile (",
            vbTab & "RouteID ( Odd )",
            vbTab & "Environment (",
            vbTab & vbTab & "AutumnFog ( fog.env )",
            vbTab & ")",
            vbTab & "Era ( 2 )",
            ")")
        Dim stream As New MstsUniReader
        ' OpenRead takes the path and two header characters. ReadParameter then starts from
        ' PeekStart and fills the object it is given.
        stream.OpenRead(route, "r"c, "0"c)
        Dim routeFile As New MstsRouteFile
        stream.ReadParameter(stream.PeekStart, routeFile)
        Assert.Equal("Odd", routeFile.RouteId.Id.value)
        ' Era stays 0 although the file gives 2, which shows that reading stops at the unexpected
        ' child and the blocks after it are not read.
        Assert.Equal(0UI, routeFile.Era.Era.value)
        ' Single proves that exactly one error is recorded for the whole read.
        Dim only As PackageErrors.PackageError = Assert.Single(stream.errors.errorList)
        Assert.Contains("Unexpected child 'AutumnFog' for parameter 'Environment'", only.getText)
        ' The error text also names the file, as File: followed by the full path.
        Assert.Contains("File:" & route, only.getText)

        ' A shape data file with a block its parser does not know, as many hold.
        Dim file As String = WriteUnicode(folder, "box.sd",
            "SIMISA@@@@@@@@@@JINX0t0t______", "",
            "shape ( box.s",
            vbTab & "ESD_Detail_Level ( 1 )",
            vbTab & "ESD_Bounding_Box ( -1 0 -1 1 2 1 )",
            ")")
        stream = New MstsUniReader
        stream.OpenRead(file, "t"c, "0"c)
        Dim data As New MstsShapeData("")
        stream.ReadParameter(stream.PeekStart, data)
        ' Blocks before the unknown one are still read, so FileName holds box.s.
        Assert.Equal("box.s", data.FileName.value)
        Assert.Contains("Unexpected child 'ESD_Bounding_Box' for parameter 'shape'", Assert.Single(stream.errors.errorList).getText)

        ' A block of another kind where a parameter is expected is a mismatch, and is not read.
        stream = New MstsUniReader
        ' The route file is opened with the shape data characters t and 0, so its Tr_RouteFile
        ' block is offered to an MstsShapeData.
        stream.OpenRead(route, "t"c, "0"c)
        data = New MstsShapeData("")
        stream.ReadParameter(stream.PeekStart, data)
        ' Nothing from the mismatched block is read into the object.
        Assert.Equal("", data.FileName.value)
        Assert.Contains("Parameter mismatch 'Tr_RouteFile' for parameter 'shape'", Assert.Single(stream.errors.errorList).getText)
        ' In a triangle list, what stands in the place of the flags is named as found.
        file = WriteUnicode(folder, "noflags.s", SmallShape.Select(Function(l) l.Replace("flags ( 1 00000000 )", "vertex_idxs ( 3 0 1 2 )")).ToArray)
        stream = New MstsUniReader
        stream.OpenRead(file, "s"c, "1"c)
        ' The error names both the block found, vertex_idxs, and the one expected, flags.
        stream.ReadParameter(stream.PeekStart, New MstsShape)
        Assert.Contains("Parameter mismatch 'vertex_idxs' for parameter 'flags'", Assert.Single(stream.errors.errorList).getText)
    End Sub

End Class
