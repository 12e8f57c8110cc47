''' <summary>
''' Unit tests of the foundation pieces: the token table's lookups by name and id,
''' culture-independent float parsing, the compressed binary form and its zlib layer, error
''' recording for an unexpected binary child, certificate loading, track path building and the
''' selected-items list. Each test builds its own objects, so no test depends on another's state.
''' The binary round trip chains three stages. It writes a route with the binary writer and
''' compresses it, inflates the part after the 16-byte header with Zlib, then reads it back with the
''' binary reader, so a fault in any stage fails that one test.
''' </summary>
Public Class FoundationTests

    <Fact>
    Public Sub TokensGiveStoredNamesAndIds()
        Dim table As New Tokens
        table.Initialise()
        ' The lookup is expected to ignore the case of the name, return the stored lower-case
        ' spelling and keep the tag that was passed in.
        Dim shape As MstsToken = table.GetTokenByName("SHAPE", "t")
        Assert.Equal("shape", shape.Name)
        Assert.Equal(&H47UI, shape.ID)
        Assert.Equal("t", shape.Tag)
        Assert.Equal("Tr_RouteFile", table.GetTokenByName("tr_routefile").Name)
        Dim info As MstsToken = table.GetTokenByName("_INFO")
        Assert.Equal("_info", info.Name)
        Assert.Equal(0UI, info.ID)
        ' A name that is not in the table gives a token named "?" rather than Nothing, so callers
        ' can read Name without a null check.
        Assert.Equal("?", table.GetTokenByName("no_such_block").Name)
        Assert.Equal("shader_names", table.GetTokenById(&H48UI, 0, 0).Name)
        ' An id that is not in the table comes back named by its decimal value, and the offset and
        ' length passed in are kept on the token.
        Dim unknown As MstsToken = table.GetTokenById(5000UI, 12, 3)
        Assert.Equal("5000", unknown.Name)
        Assert.Equal(12L, unknown.Offset)
        Assert.Equal(3UI, unknown.Length)
        ' A name added after Initialise takes the id one past owner_key's, so the test relies on
        ' owner_key holding the highest id that Initialise builds.
        table.Add("my_block")
        Assert.Equal("my_block", table.GetTokenById(table.GetTokenByName("owner_key").ID + 1UI, 0, 0).Name)
        ' A second Initialise gives the same ids as the first.
        table.Initialise()
        Assert.Equal(2UI, table.GetTokenByName("point").ID)
        Assert.Equal("shader_names", table.GetTokenById(&H48UI, 0, 0).Name)
    End Sub

    <Fact>
    Public Sub FloatsUseAPointWhateverTheCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' This culture uses a comma as its decimal separator, so parsing or formatting that
        ' followed the thread culture would turn 2.5 into something else.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim value As New MstsFloat("x")
            value.Parse("2.5")
            Assert.Equal(2.5F, value.value)
            Assert.Equal("2.5", value.ToString)
        Finally
            ' Restoring the culture in Finally keeps a failed assertion from leaving the thread in
            ' de-DE for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub BinaryFormRoundTripsThroughZlib()
        Dim route As New MstsRouteFile
        route.RouteId.Id.value = "Lakeside"
        route.Description.Description.value = "A line by the lake"
        route.Electrified.Flags.value = &HA1B2C3D4UI
        route.SpeedLimit.Limit.value = 33.5F
        route.Era.Era.value = 1960
        route.RouteStart.TileX.value = -6100
        route.RouteStart.Y.value = -12.25F

        Dim writer As New MstsBinWriter
        writer.WriteHeader("r"c, "0"c)
        writer.WriteParameter(route)
        Dim plain() As Byte = writer.basestream.ToArray
        ' Compress replaces the stream's contents, which is why plain is taken just before the
        ' call.
        writer.Compress()
        Dim packed() As Byte = writer.basestream.ToArray
        ' In the packed form, byte 7 is expected to be F, bytes 8 to 11 hold the uncompressed
        ' length minus the 16 header bytes, and the zlib data starts at byte 16 with its 0x78
        ' byte.
        Assert.Equal(Asc("F"), CInt(packed(7)))
        Assert.Equal(CUInt(plain.Length - 16), BitConverter.ToUInt32(packed, 8))
        Assert.Equal(&H78, CInt(packed(16)))

        ' A VB array bound is the last index, so data has plain.Length - 16 elements, exactly the
        ' uncompressed body.
        Dim data(plain.Length - 17) As Byte
        Dim zlibData() As Byte = packed.Skip(16).ToArray
        ' DeCompressBytes skips the two zlib header bytes itself, so it is given the stream from
        ' its 0x78 byte on, and it must fill the whole buffer.
        Assert.Equal(data.Length, New Zlib().DeCompressBytes(zlibData, data.Length, data))
        Assert.Equal(plain.Skip(16).ToArray, data)

        Dim reader As New MstsBinReader
        ' As the file loaders do, the reader is given the data after the first 16 header bytes.
        reader.OpenReadBytes("route.trk", "r"c, "0"c, data)
        Dim back As New MstsRouteFile
        reader.ReadParameter(reader.PeekStart, back)
        ' No recorded errors means that every block in the route was matched to a field.
        Assert.Empty(reader.errors.errorList)
        Assert.Equal("Lakeside", back.RouteId.Id.value)
        Assert.Equal("A line by the lake", back.Description.Description.value)
        Assert.Equal(&HA1B2C3D4UI, back.Electrified.Flags.value)
        Assert.Equal(33.5F, back.SpeedLimit.Limit.value)
        ' The era was set as 1960 and is compared as the unsigned value that the field holds.
        Assert.Equal(1960UI, back.Era.Era.value)
        Assert.Equal(-6100, back.RouteStart.TileX.value)
        Assert.Equal(-12.25F, back.RouteStart.Y.value)
    End Sub

    <Fact>
    Public Sub ZlibWritesHeaderAndAdler32()
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("Wikipedia")
        Dim compressor As New Zlib
        ' Nothing is the zero value of CompressionLevel, which is Optimal. The result must start
        ' with the fixed 78 9C header and end with the Adler-32 of the nine input letters, most
        ' significant byte first.
        compressor.CompressBytes(bytes, Nothing)
        Assert.Equal(New Byte() {&H78, &H9C}, bytes.Take(2).ToArray)
        Assert.Equal(New Byte() {&H11, &HE6, &H3, &H98}, bytes.Skip(bytes.Length - 4).ToArray)
    End Sub

    <Fact>
    Public Sub BinaryChildThatTheParserDoesNotKnowIsRecorded()
        Dim writer As New MstsBinWriter
        writer.WriteHeader("-"c, "0"c)
        Dim block As New MstsToken("profile", "p1", 0)
        writer.WriteStart(block, 0, True)
        Dim era As New MstsRouteFile.MstsEra
        era.Era.value = 3
        ' An era block nested in a profile block is not a child that the profile parser expects,
        ' so reading it should record an error.
        writer.WriteParameter(era)
        writer.WriteEnd(block, 0, True)

        Dim reader As New MstsBinReader
        ' The reader is given the writer's bytes minus the first two.
        reader.OpenReadBytes("odd.bin", "-"c, "0"c, writer.basestream.ToArray.Skip(2).ToArray)
        Dim profile As New Profile
        reader.ReadParameter(reader.PeekStart, profile)
        Assert.Equal("p1", profile.Tag)
        Dim text As String = reader.errors.getErrorText
        ' The error text is expected to name the child, the parent block and the file name given
        ' to OpenReadBytes.
        Assert.Contains("Unexpected child 'Era' for parameter 'profile'", text)
        Assert.Contains("File:odd.bin", text)
    End Sub

    ''' <summary>
    ''' A string as DynCertReader reads it: the number of characters, then two bytes each.
    ''' </summary>
    Private Shared Function CertString(ByVal id As UInteger, ByVal text As String) As Byte()
        ' The count comes from text.Length, the number of UTF-16 code units, which matches the two
        ' bytes per character that Encoding.Unicode writes.
        Return Block(id, BitConverter.GetBytes(CUInt(text.Length)), System.Text.Encoding.Unicode.GetBytes(text))
    End Function

    <Fact>
    Public Sub CertificateLoadsKeyOwnerAndEmail()
        ' The strings under ids 2, 3 and 4 inside block 1 are the ones that the key, owner and
        ' email assertions read back.
        Dim payload() As Byte = Block(1, CertString(2, "K-1234"), CertString(3, "Ann Smith"), CertString(4, "ann@example.org"))
        ' The bytes are i times 17 for i from 0 to 15, that is 0x00, 0x11 up to 0xFF, so getMd5
        ' should give them as the hex pairs 00 to ff.
        Dim md5() As Byte = Enumerable.Range(0, 16).Select(Function(i) CByte(i * 17)).ToArray
        Dim header(15) As Byte
        ' Offset 8 of the otherwise zero header holds the uncompressed payload length.
        BitConverter.GetBytes(CUInt(payload.Length)).CopyTo(header, 8)
        Dim file As String = Path.Combine(NewFolder(), "owner.cert")
        ' The file is the 16-byte header, then the packed payload, then the 16 checksum bytes at
        ' the end.
        System.IO.File.WriteAllBytes(file, header.Concat(Packed(payload)).Concat(md5).ToArray)

        Dim cert As New certFile
        ' Opened for reading only, so a file that another reader holds open loads too.
        Using New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            cert.Load(file)
        End Using
        Assert.Equal("K-1234", cert.cert.certKey.key.value)
        Assert.Equal("Ann Smith", cert.cert.certOwner.owner.value)
        Assert.Equal("ann@example.org", cert.cert.certEmail.email.value)
        Assert.Equal("00112233445566778899aabbccddeeff", cert.getMd5)

        ' Define replaces the loaded values in place.
        cert.cert.Define("K-9", "Bob", "bob@example.org")
        Assert.Equal("Bob", cert.cert.certOwner.owner.value)
    End Sub

    <Fact>
    Public Sub TrackPathAddsFillersAndSumsLength()
        Dim path As New DynTrackPath
        ' This is a curve of radius 10 over 30 degrees, 10·π·30/180 ≈ 5.236 long. The two
        ' following adds are straights of 5 and 20.
        path.Add(7, 10, 30)
        path.Add(8, 5, 0)
        path.Add(9, 20, 0)
        ' A curve first gets a zero straight before it; a straight on a curve's place a zero curve.
        Assert.Equal({False, True, False, True, False}, path.Items.Select(Function(i) CBool(i.isCurve)).ToArray)
        ' Each filler carries UInt32.MaxValue as its section index, so it is told apart from the
        ' real sections 7, 8 and 9.
        Assert.Equal({UInt32.MaxValue, 7UI, 8UI, UInt32.MaxValue, 9UI}, path.Items.Select(Function(i) i.SectionIdx).ToArray)
        path.AddStraight(100)
        path.AddCurve(50, 90)
        path.AddSkew(4, 15)
        Assert.Equal(15.0F, path.Items.Last.Skew)
        ' The total is about 5.236 + 5 + 20 + 100 + 78.540 + 4 = 212.776. Here AddCurve(50, 90)
        ' counts as 50·π/2 and the skew adds its 4, and the sum is compared to three decimals.
        Dim expected As Double = 10 * Math.PI * 30 / 180 + 5 + 20 + 100 + 50 * Math.PI / 2 + 4
        Assert.Equal(expected, path.Length, 3)
    End Sub

    <Fact>
    Public Sub SelectedItemsMatchOnTileAndUidAndDeleteTheFirst()
        Dim items As New SelectedItems
        ' The matches below show that items are found by their first three arguments, and that the
        ' fourth argument plays no part.
        items.Add(1, 2, 5, 10, 0, 0, 0, "a")
        items.Add(1, 3, 5, 11, 0, 0, 0, "b")
        items.Add(1, 2, 5, 12, 0, 0, 0, "c")
        Assert.True(items.ContainsItem(1, 3, 5))
        Assert.False(items.ContainsItem(2, 2, 5))
        Assert.False(items.ContainsItem(1, 2, 6))
        ' Both a and c match 1, 2, 5, but only the first one added, a, is removed.
        items.Delete(1, 2, 5)
        Assert.Equal({"b", "c"}, items.Items.Select(Function(i) i.profileId).ToArray)
        ' A key with no match leaves the list unchanged and does not throw.
        items.Delete(9, 9, 9)
        Assert.Equal(2, items.Items.Count)
    End Sub

End Class
