' Loads profile packages from a folder into a dictionary keyed by package tag, then resolves their
' dotted inheritance references so each profile and its materials, parts, extrusions, end shapes,
' arrays and LODs can take data from a named source. Load clears the dictionary, reads every
' .profile and .dpp file through PackageFile, adds each package whose tag is new, and then calls
' BuildPackages. BuildPackages repeats passes until isBuilt reports every package built or the
' pass limit is reached. GetProfileByRef later resolves "package.profile" references against the
' built dictionary. Separate classes collect error texts, read and write a route file through the
' Msts reader and writer, and hold a list of selected items.
Imports OrtsProfileLib.ProfileLib

Public Class ProfilePackages
    ''' <summary>
    ''' Keyed by each package's Tag: Load fills it, while BuildPackages, Exists and the lookup
    ''' members read it.
    ''' </summary>
    Public Package As New Dictionary(Of String, ProfilePackage)
    Public packageErrors As PackageErrors
    ''' <summary>
    ''' True only when pkid is a key and the stored package's Tag equals that key. A missing key
    ''' makes the indexer raise KeyNotFoundException, which the Catch turns into False, so callers
    ''' get a plain yes or no.
    ''' </summary>
    Public Function Exists(ByVal pkid As String)
        Dim rval As Boolean = True
        Try
            rval = pkid = Package(pkid).Tag
        Catch ex As Exception
            rval = False
        End Try
        Return rval
    End Function
    ''' <summary>
    ''' ContainsKey is checked first, so an unknown id yields Nothing instead of the exception the
    ''' indexer would raise.
    ''' </summary>
    Public Function GetPackageById(id As String) As ProfilePackage
        Dim returnValue As ProfilePackage = Nothing
        If Package.ContainsKey(id) Then
            returnValue = Package(id)
        End If
        Return returnValue
    End Function
    Public Function GetProfileByRef(ref As String) As Profile
        Dim returnValue As Profile = Nothing
        ' A reference must contain a dot: "std.base" gives package "std" and profile "base", and
        ' text with no dot returns Nothing. Only the first two segments are used, so "a.b.c" looks
        ' up profile "b" in package "a".
        If InStr(ref, ".") > 0 Then
            Dim rValues As String() = Split(ref, ".")
            Dim pkid As String = rValues(0)
            Dim prid As String = rValues(1)
            ' An unknown package id makes GetPackageById return Nothing, and so this returns Nothing.
            If GetPackageById(pkid) IsNot Nothing Then returnValue = GetPackageById(pkid).GetProfileById(prid)
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' True when every package reports IsBuilt. An empty dictionary also gives True, because
    ''' nothing ever clears rval. BuildPackages uses this as its stop test.
    ''' </summary>
    Public ReadOnly Property isBuilt
        Get
            Dim rval As Boolean = True
            For Each pk In Package.Values
                If Not pk.IsBuilt Then rval = False
            Next
            Return rval
        End Get
    End Property
    ''' <summary>
    ''' Counts the built packages, so NumBuilt equals Package.Count exactly when isBuilt is True.
    ''' </summary>
    Public ReadOnly Property NumBuilt As Integer
        Get
            Dim rVal As Integer = 0
            For Each pk In Package.Values
                If pk.IsBuilt Then rVal += 1
            Next
            Return rVal
        End Get
    End Property
    ''' <summary>
    ''' Each pass walks every package and, within it, every profile not yet built. For such a
    ''' profile it applies inheritance in a fixed order: first the whole profile, then the whole
    ''' Materials, Parts and Lods collections, then individual materials, parts with their
    ''' extrusions, end shapes and arrays, and finally individual LODs. Problems are reported
    ''' through message boxes, not returned to the caller.
    ''' </summary>
    Sub BuildPackages()
        Dim cnt As Integer = 0
        ' Passes repeat while any package is unbuilt and stop after 15, so a reference that never
        ' resolves cannot loop forever. After the last pass, the check below shows a single
        ' summary message.
        While Not isBuilt And cnt < 15
            For Each p In Package.Keys
                Dim k = Package(p).profile.Keys
                For Each n In k
                    ' Only unbuilt profiles are touched, so later passes revisit just the ones
                    ' still pending.
                    If Not Package(p).profile(n).IsBuilt Then
                        If Not Package(p).profile(n).Inherit.IsNull Then
                            Dim iprofile As String = Package(p).profile(n).Copy.Inherit.Ref.value
                            Dim pkr As String() = Split(iprofile, ".")
                            Try
                                Dim m As New Profile
                                ' One segment names a profile in the same package. In that case
                                ' iprofile is rewritten, for example "base" in package "std"
                                ' becomes "std.base", so messages show the full reference. Two
                                ' segments name the package and the profile, and any other count
                                ' is rejected.
                                Select Case pkr.Length
                                    Case 1
                                        m = Package(p).profile(pkr(0))
                                        iprofile = p & "." & pkr(0)
                                    Case 2
                                        m = Package(pkr(0)).profile(pkr(1))
                                        ' The protection test runs after the lookup but before
                                        ' InheritProfile, so a protected source package is never
                                        ' merged in.
                                        If Not Package(pkr(0)).protect.IsNull Then
                                            MsgBox("Cannot inherit from a protected profile '" & pkr(0) & "'")
                                            ' Exit For leaves the loop over this package's
                                            ' profiles, so the package's remaining profiles wait
                                            ' for the next pass.
                                            Exit For
                                        End If
                                    Case Else
                                        MsgBox(("Invalid inheritance reference " + "'" + iprofile + "'"))
                                        Exit For
                                End Select
                                Package(p).profile(n).InheritProfile(m)
                            Catch e As Exception
                                MsgBox("Error inheriting Profile from '" + iprofile + "'" + e.ToString)
                                Exit For
                            End Try
                        End If
                        ' Whole-collection inheritance for Materials, Parts and Lods uses the same
                        ' one- or two-segment profile reference as the profile itself. Each of the
                        ' three blocks is checked independently of the others.
                        If Not Package(p).profile(n).Materials.Inherit.IsNull Then
                            Dim p_material_refs As String = Package(p).profile(n).Materials.Inherit.Ref.value
                            Dim material_ref As String() = Split(p_material_refs, ".")
                            Dim mat As New Profile.ProfileMaterials
                            Try
                                Select Case material_ref.Length
                                    Case 1
                                        mat = Package(p).profile(material_ref(0)).Materials
                                    Case 2
                                        mat = Package(material_ref(0)).profile(material_ref(1)).Materials
                                    Case Else
                                        MsgBox(("Invalid inheritance reference " + "'" + p_material_refs + "'"))
                                        Exit For
                                End Select
                                Package(p).profile(n).Materials.InheritMaterials(mat)
                            Catch
                                MsgBox("Error inheriting Materials from '" + p_material_refs + "'")
                                Exit For
                            End Try
                        End If
                        If Not Package(p).profile(n).Parts.Inherit.IsNull Then
                            Dim p_parts_refs As String = Package(p).profile(n).Parts.Inherit.Ref.value
                            Dim parts_ref As String() = Split(p_parts_refs, ".")
                            Dim pt As New Profile.ProfileParts
                            Try
                                Select Case parts_ref.Length
                                    Case 1
                                        pt = Package(p).profile(parts_ref(0)).Parts
                                    Case 2
                                        pt = Package(parts_ref(0)).profile(parts_ref(1)).Parts
                                    Case Else
                                        MsgBox(("Invalid inheritance reference " + "'" + p_parts_refs + "'"))
                                        Exit For
                                End Select
                                Package(p).profile(n).Parts.InheritParts(pt)
                            Catch
                                MsgBox("Error inheriting Parts from '" + p_parts_refs + "'")
                                Exit For
                            End Try
                        End If
                        If Not Package(p).profile(n).Lods.Inherit.IsNull Then
                            Dim p_lods_refs As String = Package(p).profile(n).Lods.Inherit.Ref.value
                            Dim lods_ref As String() = Split(p_lods_refs, ".")
                            Dim la As New Profile.ProfileDetailLevels
                            Try
                                Select Case lods_ref.Length
                                    Case 1
                                        la = Package(p).profile(lods_ref(0)).Lods
                                    Case 2
                                        la = Package(lods_ref(0)).profile(lods_ref(1)).Lods
                                    Case Else
                                        MsgBox(("Invalid inheritance reference " + "'" + p_lods_refs + "'"))
                                        Exit For
                                End Select
                                Package(p).profile(n).Lods.InheritLods(la)
                            Catch
                                MsgBox("Error inheriting LOD's from '" + p_lods_refs + "'")
                                Exit For
                            End Try
                        End If
                        ' Single materials accept one more segment. "m" is a material in the same
                        ' profile, "pr.m" is one in another profile of this package, and "pk.pr.m"
                        ' is one in another package. Exit For here abandons only the remaining
                        ' materials of this profile.
                        For Each ma As Profile.ProfileMaterial In Package(p).profile(n).Materials.Material.Values
                            If Not ma.Inherit.IsNull Then
                                Dim p_material_ref As String = ma.Inherit.Ref.value
                                Dim material_ref As String() = Split(p_material_ref, ".")
                                Dim mref As New Profile.ProfileMaterial
                                Try
                                    Select Case material_ref.Length
                                        Case 1
                                            mref = Package(p).profile(n).Materials.Material(material_ref(0))
                                        Case 2
                                            mref = Package(p).profile(material_ref(0)).Materials.Material(material_ref(1))
                                        Case 3
                                            mref = Package(material_ref(0)).profile(material_ref(1)).Materials.Material(material_ref(2))
                                        Case Else
                                            MsgBox(("Invalid inheritance reference " + "'" + p_material_ref + "'"))
                                            Exit For
                                    End Select
                                    Package(p).profile(n).Materials.Material(ma.Tag).InheritMaterial(mref)
                                Catch
                                    MsgBox("Error inheriting Material from '" + p_material_ref + "'")
                                    Exit For
                                End Try
                            End If
                        Next
                        ' Parts follow the material reference rules. After each part's own
                        ' reference is handled, its extrusions, end shapes and arrays are resolved
                        ' whether or not the part itself inherits.
                        For Each pa As Profile.ProfilePart In Package(p).profile(n).Parts.Part.Values
                            If Not pa.Inherit.IsNull Then
                                Dim p_part_ref As String = pa.Inherit.Ref.value
                                Dim part_ref As String() = Split(p_part_ref, ".")
                                Dim pref As New Profile.ProfilePart
                                Try
                                    Select Case part_ref.Length
                                        Case 1
                                            pref = Package(p).profile(n).Parts.Part(part_ref(0))
                                        Case 2
                                            pref = Package(p).profile(part_ref(0)).Parts.Part(part_ref(1))
                                        Case 3
                                            pref = Package(part_ref(0)).profile(part_ref(1)).Parts.Part(part_ref(2))
                                        Case Else
                                            MsgBox(("Invalid inheritance reference " + "'" + p_part_ref + "'"))
                                            Exit For
                                    End Select
                                    Package(p).profile(n).Parts.Part(pa.Tag).InheritPart(pref)
                                Catch
                                    MsgBox("Error inheriting Part from '" + p_part_ref + "'")
                                    Exit For
                                End Try
                            End If
                            ' Extrusion references go up to four segments. "e" is in the same
                            ' part, "pt.e" is in another part of this profile, "pr.pt.e" is in
                            ' another profile, and "pk.pr.pt.e" is in another package. Errors here
                            ' are reported without Exit For, so later extrusions are still
                            ' processed.
                            For Each e As Profile.PartExtrusion In Package(p).profile(n).Parts.Part(pa.Tag).Extrusion.Values
                                If Not e.Inherit.IsNull Then
                                    Dim p_extrusion_ref As String = e.Inherit.Ref.value
                                    Dim extrusion_ref As String() = Split(p_extrusion_ref, ".")
                                    Dim pe As New Profile.PartExtrusion
                                    Try
                                        Select Case extrusion_ref.Length
                                            Case 1
                                                pe = Package(p).profile(n).Parts.Part(pa.Tag).Extrusion(extrusion_ref(0))
                                            Case 2
                                                pe = Package(p).profile(n).Parts.Part(extrusion_ref(0)).Extrusion(extrusion_ref(1))
                                            Case 3
                                                pe = Package(p).profile(extrusion_ref(0)).Parts.Part(extrusion_ref(1)).Extrusion(extrusion_ref(2))
                                            Case 4
                                                pe = Package(extrusion_ref(0)).profile(extrusion_ref(1)).Parts.Part(extrusion_ref(2)).Extrusion(extrusion_ref(3))
                                            Case Else
                                                MsgBox(("Invalid inheritance reference " + "'" + p_extrusion_ref + "'"))
                                        End Select
                                        Package(p).profile(n).Parts.Part(pa.Tag).Extrusion(e.Tag).InheritExtrusion(pe)
                                    Catch
                                        MsgBox("Error inheriting Extrusion from '" + p_extrusion_ref + "'")
                                    End Try
                                End If
                            Next
                            ' End shapes use the same four-level reference scheme as extrusions,
                            ' with the same continue-after-error handling.
                            For Each epa As Profile.PartEndShape In Package(p).profile(n).Parts.Part(pa.Tag).EndShape.Values
                                If Not epa.Inherit.IsNull Then
                                    Dim p_epa_ref As String = epa.Inherit.Ref.value
                                    Dim ep_ref As String() = Split(p_epa_ref, ".")
                                    Dim epa_ref As New Profile.PartEndShape
                                    Try
                                        Select Case ep_ref.Length
                                            Case 1
                                                epa_ref = Package(p).profile(n).Parts.Part(pa.Tag).EndShape(ep_ref(0))
                                            Case 2
                                                epa_ref = Package(p).profile(n).Parts.Part(ep_ref(0)).EndShape(ep_ref(1))
                                            Case 3
                                                epa_ref = Package(p).profile(ep_ref(0)).Parts.Part(ep_ref(1)).EndShape(ep_ref(2))
                                            Case 4
                                                epa_ref = Package(ep_ref(0)).profile(ep_ref(1)).Parts.Part(ep_ref(2)).EndShape(ep_ref(3))
                                            Case Else
                                                MsgBox(("Invalid inheritance reference " + "'" + p_epa_ref + "'"))
                                        End Select
                                        Package(p).profile(n).Parts.Part(pa.Tag).EndShape(epa.Tag).InheritEndShape(epa_ref)
                                    Catch
                                        MsgBox("Error inheriting EndShape from '" + p_epa_ref + "'")
                                    End Try
                                End If
                            Next
                            ' Arrays also use the four-level scheme. Their error message calls
                            ' them ShapeArray.
                            For Each ar As Profile.PartArray In Package(p).profile(n).Parts.Part(pa.Tag).Array.Values
                                If Not ar.Inherit.IsNull Then
                                    Dim p_array_ref As String = ar.Inherit.Ref.value
                                    Dim array_ref As String() = Split(p_array_ref, ".")
                                    Dim arr_ref As New Profile.PartArray
                                    Try
                                        Select Case array_ref.Length
                                            Case 1
                                                arr_ref = Package(p).profile(n).Parts.Part(pa.Tag).Array(array_ref(0))
                                            Case 2
                                                arr_ref = Package(p).profile(n).Parts.Part(array_ref(0)).Array(array_ref(1))
                                            Case 3
                                                arr_ref = Package(p).profile(array_ref(0)).Parts.Part(array_ref(1)).Array(array_ref(2))
                                            Case 4
                                                arr_ref = Package(array_ref(0)).profile(array_ref(1)).Parts.Part(array_ref(2)).Array(array_ref(3))
                                            Case Else
                                                MsgBox(("Invalid inheritance reference " + "'" + p_array_ref + "'"))
                                        End Select
                                        Package(p).profile(n).Parts.Part(pa.Tag).Array(ar.Tag).InheritArray(arr_ref)
                                    Catch
                                        MsgBox("Error inheriting ShapeArray from '" + p_array_ref + "'")
                                    End Try
                                End If
                            Next
                        Next
                        ' LOD entries take up to three segments, like materials: same profile,
                        ' another profile of this package, or another package.
                        For Each l As Profile.ProfileDetailLevel In Package(p).profile(n).Lods.Lod.Values
                            If Not l.Inherit.IsNull Then
                                Dim p_lod_ref As String = l.Inherit.Ref.value
                                Dim lod_ref As String() = Split(p_lod_ref, ".")
                                Dim ll As New Profile.ProfileDetailLevel
                                Try
                                    Select Case lod_ref.Length
                                        Case 1
                                            ll = Package(p).profile(n).Lods.Lod(lod_ref(0))
                                        Case 2
                                            ll = Package(p).profile(lod_ref(0)).Lods.Lod(lod_ref(1))
                                        Case 3
                                            ll = Package(lod_ref(0)).profile(lod_ref(1)).Lods.Lod(lod_ref(2))
                                        Case Else
                                            MsgBox(("Invalid inheritance reference " + "'" + p_lod_ref + "'"))
                                    End Select
                                    Package(p).profile(n).Lods.Lod(l.Tag).InheritLod(ll)
                                Catch
                                    MsgBox("Error inheriting Lod from '" + p_lod_ref + "'")
                                End Try
                            End If
                        Next
                    End If
                Next
            Next
            ' cnt counts whole passes over all packages, not individual references.
            cnt += 1
        End While
        ' isBuilt is still False here only when the pass limit ended the loop.
        If Not isBuilt Then
            MsgBox("One or more profiles not inheriting correctly")
        End If
    End Sub
    ''' <summary>
    ''' The dictionary is cleared first, so a reload replaces every package. A missing directory
    ''' leaves the dictionary empty, and BuildPackages then does no passes, because isBuilt is True
    ''' for an empty dictionary.
    ''' </summary>
    Public Sub Load(ByVal profilePath As String)
        Package.Clear()
        If IO.Directory.Exists(profilePath) Then
            Dim profileDir As New IO.DirectoryInfo(profilePath)
            Dim profileFiles() As IO.FileInfo = profileDir.GetFiles
            For Each f As IO.FileInfo In profileFiles
                ' The suffix tests are case-sensitive, so a file ending ".PROFILE" is skipped.
                ' .profile files go through Load and .dpp files through LoadDpp, and both are then
                ' added the same way.
                If f.FullName.EndsWith(".profile") Then
                    Dim packageFile As New PackageFile
                    packageFile.Load(f.FullName)
                    ' On a duplicate Tag, the first file loaded keeps the key and the later one is
                    ' reported and discarded. GetFiles does not guarantee an order, so which file
                    ' wins depends on the directory listing.
                    If Not Exists(packageFile.package.Tag) Then
                        Package.Add(packageFile.package.Tag, packageFile.package)
                    Else
                        MsgBox("Package '" + packageFile.package.Tag + "'" + " already loaded")
                    End If
                End If
                If f.FullName.EndsWith(".dpp") Then
                    Dim packageFile As New PackageFile
                    packageFile.LoadDpp(f.FullName)
                    If Not Exists(packageFile.package.Tag) Then
                        Package.Add(packageFile.package.Tag, packageFile.package)
                    Else
                        MsgBox("Package '" + packageFile.package.Tag + "'" + " already loaded")
                    End If
                End If

            Next
        End If
        ' Inheritance is resolved only after every file in the folder is in the dictionary, so
        ' cross-package references can find their sources regardless of file order.
        BuildPackages()
    End Sub
End Class

''' <summary>
''' Collects error entries, each a position paired with a text, and joins the texts for display.
''' </summary>
Public Class PackageErrors
    Public errorList As New List(Of PackageError)
    Public Sub add(errorPosition As Long, errorText As String)
        Dim packageError As New PackageError(errorPosition:=errorPosition, errorText:=errorText)
        errorList.Add(packageError)
    End Sub
    Public ReadOnly Property getErrorText As String
        Get
            Dim returnVal As String = ""
            For Each e As PackageError In errorList
                ' Each text is followed by two CRLFs, so messages are separated by a blank line
                ' and the result ends with one. With no entries the result is an empty string.
                ' Positions are not included in this text.
                returnVal = returnVal & e.getText & vbCrLf & vbCrLf
            Next
            Return returnVal
        End Get
    End Property
    Public Class PackageError
        Private fPos As Long
        Private fText As String
        Sub New(errorPosition As Long, errorText As String)
            fPos = errorPosition
            fText = errorText
        End Sub
        Public ReadOnly Property getText As String
            Get
                Return fText
            End Get

        End Property
        Public ReadOnly Property getPosition As Long
            Get
                Return fPos
            End Get

        End Property
    End Class
End Class

''' <summary>
''' Holds one MstsRouteFile: LoadUnicode parses a file into it, and SaveUnicode writes it back, by
''' default to the path last loaded.
''' </summary>
Public Class RouteFile
    Public Tr_RouteFile As MstsRouteFile
    Private readStream As MstsStreamReader
    Private fFileName As String
    Public ReadOnly Property GetFileName() As String
        Get
            ' The name comes from the parsed content, not from fFileName, so it can differ from
            ' the path given to LoadUnicode.
            Return Tr_RouteFile.FileName.Filename.ToString
        End Get
    End Property
    Public Sub New()
        Tr_RouteFile = New MstsRouteFile
    End Sub
    Public Sub LoadUnicode(fileName As String)
        ' A fresh object is created for each load, so nothing from a previously loaded file
        ' remains. The path is kept as the default target for SaveUnicode.
        Tr_RouteFile = New MstsRouteFile
        fFileName = fileName
        readStream = New MstsUniReader
        readStream.OpenRead(fileName, "r"c, "0"c)
        ' The start token from PeekStart is passed together with Tr_RouteFile to ReadParameter,
        ' which fills the object from the stream.
        Dim rToken As MstsToken = readStream.PeekStart
        readStream.ReadParameter(rToken, Tr_RouteFile)
    End Sub
    Public Sub SaveUnicode(Optional fileName As String = "")
        ' An empty name writes back to the file last loaded.
        If fileName = "" Then fileName = fFileName
        Dim tw As New MstsUniWriter
        ' The header uses the same two characters that LoadUnicode passes to OpenRead.
        tw.WriteHeader("r"c, "0"c)
        tw.WriteParameter(Tr_RouteFile)
        tw.WriteCrLf()
        ' All content is built up in the writer first and reaches disk only in this final step.
        tw.WriteToFile(fileName)
    End Sub
End Class


''' <summary>
''' Read-only record of one selection: tile coordinates, UiD, shape id, position X, Y and Z, and
''' profile id, all set only through the constructor.
''' </summary>
Public Class SelectedItem
    Private fTileX As Integer = 0
    Private fTileY As Integer = 0
    Private fUiD As UInteger = 0
    Private fShapeId As UInteger
    Private fX As Single
    Private fY As Single
    Private fZ As Single
    Private fProfileId As String
    Sub New()
    End Sub
    Sub New(tileX As Integer, tileY As Integer, wfUiD As Integer, shapeId As UInteger, x As Single, y As Single, z As Single, profileId As String)
        fTileX = tileX
        fTileY = tileY
        fX = x
        fY = y
        fZ = z
        fUiD = wfUiD
        fShapeId = shapeId
        fProfileId = profileId
    End Sub
    ReadOnly Property TileX As Integer
        Get
            Return fTileX
        End Get
    End Property
    ReadOnly Property TileY As Integer
        Get
            Return fTileY
        End Get
    End Property
    ReadOnly Property UiD As Integer
        Get
            Return fUiD
        End Get
    End Property
    ReadOnly Property Shapeid As UInteger
        Get
            Return fShapeId
        End Get
    End Property
    ReadOnly Property X As Single
        Get
            Return fX
        End Get
    End Property
    ReadOnly Property Y As Single
        Get
            Return fY
        End Get
    End Property
    ReadOnly Property Z As Single
        Get
            Return fZ
        End Get
    End Property
    ReadOnly Property profileId As String
        Get
            Return fProfileId
        End Get
    End Property
End Class
''' <summary>
''' Add does not check for duplicates. Delete and ContainsItem identify an item by tile X, tile Y
''' and UiD only, ignoring shape id, position and profile.
''' </summary>
Public Class SelectedItems
    Public Items As New List(Of SelectedItem)
    Sub Add(tileX As Integer, tileY As Integer, uID As UInteger, shapeId As UInteger, x As Single, y As Single, z As Single, profileId As String)
        Dim i As New SelectedItem(tileX, tileY, uID, shapeId, x, y, z, profileId)
        Items.Add(i)
    End Sub
    ''' <summary>
    ''' When several items share the same tile and UiD, only the first match is removed.
    ''' </summary>
    Sub Delete(tileX As Integer, tileY As Integer, uID As UInteger)
        If ContainsItem(tileX, tileY, uID) Then
            Dim num As Integer = Items.Count - 1
            ' num is fixed before the loop, so Exit For after RemoveAt is required. Removal
            ' shrinks the list and shifts later items, and continuing the loop would index past
            ' the end.
            For i = 0 To num
                If (Items(i).TileX = tileX And Items(i).TileY = tileY And Items(i).UiD = uID) Then
                    Items.RemoveAt(i)
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Linear scan of the list. An empty list gives num = -1, so the body never runs and False is
    ''' returned. For example, tile (3, 4) with uID 7 matches only an item whose three values are
    ''' all equal.
    ''' </summary>
    Function ContainsItem(tileX As Integer, tiley As Integer, uID As UInteger) As Boolean
        ContainsItem = False
        Dim num As Integer = Items.Count - 1
        For i As Integer = 0 To num
            If Items(i).TileX = tileX And Items(i).TileY = tiley And Items(i).UiD = uID Then
                ContainsItem = True
                Exit For
            End If
        Next
    End Function
End Class
