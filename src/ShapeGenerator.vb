''' <summary>
''' Builds one mesh from a Profile and a DynTrackPath. GenerateShape walks the path's sections,
''' keeping a running position, a heading in degrees and the distance from the path start, and
''' passes each section's starting pose to GenerateStraight or GenerateCurve. Those two walk the
''' profile's detail levels and LOD objects, resolve part names, and call GenerateStraightPart or
''' GenerateCurvePart, which append triangles for extrusions, end caps and repeated array copies to
''' the shared mesh. The fields hold the profile and mesh being built and are replaced on every
''' GenerateShape call, so the part generators only work inside that call. Save writes out the file
''' built by the most recent GenerateShape.
''' </summary>
Public Class ShapeGenerator
    ''' <summary>
    ''' Replaced by GenerateShape on every call; until then Save writes this empty file.
    ''' </summary>
    Private fShapeFile As New ShapeFile
    ''' <summary>
    ''' Collects every LOD and triangle of the current run; all generator methods add to it instead
    ''' of returning geometry.
    ''' </summary>
    Private fMesh As New Mesh
    ''' <summary>
    ''' Source of materials, detail levels and parts; set from GenerateShape's argument and read by
    ''' the section and part generators.
    ''' </summary>
    Private fProfile As New Profile

    ''' <summary>
    ''' Each call starts a new ShapeFile and Mesh, so the result of an earlier call is not added to.
    ''' </summary>
    Public Function GenerateShape(profile As Profile, path As DynTrackPath, ref As String) As ShapeFile
        fProfile = profile
        fShapeFile = New ShapeFile
        fMesh = New Mesh
        fMesh.ProfileRef = ref

        ' Running pose in the ground plane: x and y are the start of the next section, rotation
        ' its heading in degrees, dist its distance from the path start. Heading 0 points along +y
        ' and positive angles turn toward -x, as the offsets below show.
        Dim x As Single = 0
        Dim y As Single = 0
        Dim rotation As Single = 0
        Dim dist As Single = 0

        ' Copies each profile material into a mesh material under the same tag, turning the
        ' lighting, alpha test and z-buffer settings into numbers.
        For Each matDef As Profile.ProfileMaterial In fProfile.Materials.Material.Values
            Dim lightingval As Integer = matDef.Lighting.ToInt
            Dim alphatestmodeval As UInteger = matDef.AlphaTestMode.ToUint
            Dim zbuffermodeval As UInteger = matDef.ZbufferMode.ToUint
            Dim mat As New Mesh.MeshMaterial(matDef.Tag, matDef.Shader.ShaderName.value, matDef.Filter.FilterName.value, matDef.Image.ImageName.value, lightingval, matDef.MipMapLodBias.Bias.value, alphatestmodeval, 0, zbuffermodeval)
            fMesh.Materials.Add(matDef.Tag, mat)
        Next

        ' idx counts every path item, skipped ones included, so startPath and endPath mean the
        ' first and last item of the list, not the first and last item that produces geometry.
        Dim idx As Integer = 0
        For Each item As DynTrackPath.DynTrackPathItem In path.Items
            ' Items whose SectionIdx is UInt32.MaxValue produce nothing and leave the pose
            ' unchanged; only idx advances.
            If item.SectionIdx = UInt32.MaxValue Then
            ElseIf item.isCurve Then
                ' The curve is built from the pose at its start; the pose is moved only after this
                ' call returns.
                GenerateCurve(item.Size, item.Angle, x, y, rotation, path.Length, idx = 0, idx = path.Items.Count - 1, dist)

                ' Advances the pose by the curve's chord. In local terms the end point is (-(R -
                ' R·cos a), R·sin a): radius 50 and angle 90 give (-50, 50). That offset is then
                ' turned by the current heading, so at heading 90 it becomes (-50, -50).
                Dim rad_rotation As Single = rotation * Math.PI / 180
                Dim offset_x As Single = -(item.Size - item.Size * Math.Cos(item.Angle * Math.PI / 180))
                Dim offset_y As Single = item.Size * Math.Sin(item.Angle * Math.PI / 180)
                Dim rot_offset_x As Single = Math.Cos(rad_rotation) * offset_x - Math.Sin(rad_rotation) * offset_y
                Dim rot_offset_y As Single = Math.Sin(rad_rotation) * offset_x + Math.Cos(rad_rotation) * offset_y
                x += rot_offset_x
                y += rot_offset_y
                rotation += item.Angle
                ' Arc length from radius and angle in degrees: radius 50 and angle 90 add about
                ' 78.54.
                dist += (2 * Math.PI * item.Size / 360) * item.Angle
            Else
                ' Straights are passed Skew, not Angle: GenerateStraight turns its geometry by
                ' skew, while the pose below moves along Angle plus the heading and adds skew to
                ' the heading afterwards.
                GenerateStraight(item.Size, item.Skew, x, y, rotation, path.Length, idx = 0, idx = path.Items.Count - 1, dist)

                ' Moves the pose Size along the heading Angle + rotation: size 100 at heading 90
                ' gives an offset of (-100, 0).
                Dim rot_offset_x As Single = -(item.Size * Math.Sin((item.Angle + rotation) * Math.PI / 180))
                Dim rot_offset_y As Single = item.Size * Math.Cos((item.Angle + rotation) * Math.PI / 180)
                x += rot_offset_x
                y += rot_offset_y
                ' dist grows by the straight's length so the next section's texture offsets and
                ' array spacing continue from here.
                dist += item.Size
                rotation += item.Skew
            End If
            idx += 1
        Next

        ' Vertex normals are computed once, after every section has added its triangles.
        fMesh.calcVertexNormals()
        fShapeFile.shape.AddMesh(fMesh)
        ' The same object stays in fShapeFile, which is what Save writes.
        Return fShapeFile
    End Function


    ''' <summary>
    ''' Builds one straight section at every detail level. Parameters arrive by value, so adding
    ''' skew to rotation here does not change the caller's heading.
    ''' </summary>
    Private Sub GenerateStraight(length As Single, skew As Single, origin_x As Single, origin_y As Single, rotation As Single, pathLen As Single, startPath As Boolean, endPath As Boolean, dist As Single)
        rotation += skew
        Dim idx As Integer = 0
        For Each detail As Profile.ProfileDetailLevel In fProfile.Lods.Lod.Values
            Dim distance As Single = detail.Distance.distance.value
            If idx = 0 Then
                ' Only the first level in Lods.Lod.Values order gets half the path length added to
                ' its distance, using integer division: pathLen 250 adds 125.
                distance += pathLen \ 2
            End If
            ' Registers the level with the mesh; the same distance is then passed to every
            ' AddTriangle call for this level.
            fMesh.AddLod(distance)
            'Generate Object
            Dim parentTag As String = detail.LodObject.Tag
            ' Parts of the level's main object are built with the object's tag as name and an
            ' empty parent.
            For Each partName As String In detail.LodObject.Part.ConvertAll(Function(u) u.PartName.value)
                ' Parts(partName) serves as a Boolean test for whether the profile defines the
                ' part; Part(partName) then fetches it.
                If fProfile.Parts(partName) Then
                    Dim part As Profile.ProfilePart = fProfile.Parts.Part(partName)
                    ' Not applies only to the first operand, so a part is generated only when
                    ' IsDropPart(part.Tag) is False and Drop is null. And does not short-circuit, so
                    ' both sides are always evaluated.
                    If Not detail.LodObject.IsDropPart(part.Tag) And part.Drop.IsNull Then
                        ' Quality is a percentage passed on as a fraction, 75 becoming 0.75; it
                        ' scales the segment count of each extrusion.
                        GenerateStraightPart(parentTag, detail.LodObject.Origin.X.value, detail.LodObject.Origin.Y.value, detail.LodObject.Origin.Z.value, "", part, length, origin_x, origin_y, rotation, distance, detail.Quality.perc.value / 100, detail.LodObject.SubObjectId.Id.value, startPath, endPath, dist)
                    End If
                Else
                    ' An unknown name shows a message box and is skipped; the rest of the level
                    ' still builds, and the message appears again for every section and level that
                    ' lists it.
                    MsgBox("Unknown part '" + partName + "'")
                End If
            Next
            ' Child objects get their own tag, origin and sub-object id, with the main object's
            ' tag as parent; they share the level's distance and quality.
            For Each subobject As Profile.LodObject In detail.LodObject.Children.Values
                For Each partName As String In subobject.Part.ConvertAll(Function(u) u.PartName.value)
                    If fProfile.Parts(partName) Then
                        Dim part As Profile.ProfilePart = fProfile.Parts.Part(partName)
                        If Not subobject.IsDropPart(part.Tag) And part.Drop.IsNull Then
                            GenerateStraightPart(subobject.Tag, subobject.Origin.X.value, subobject.Origin.Y.value, subobject.Origin.Z.value, parentTag, part, length, origin_x, origin_y, rotation, distance, detail.Quality.perc.value / 100, subobject.SubObjectId.Id.value, startPath, endPath, dist)
                        End If
                    Else
                        MsgBox("Unknown part '" + partName + "'")
                    End If
                Next
            Next
            idx += 1
        Next
    End Sub

    ''' <summary>
    ''' Appends one straight part: its extrusions swept along length, its end caps when this section
    ''' begins or ends the path, and its array copies. origin_x, origin_y and rotation place the
    ''' section; of org_x, org_y and org_z only org_y shifts extrusion heights, while all three go
    ''' to AddTriangle.
    ''' </summary>
    Private Sub GenerateStraightPart(name As String, org_x As Single, org_y As Single, org_z As Single, parent As String, part As Profile.ProfilePart, length As Single, origin_x As Single, origin_y As Single, rotation As Single, distance As Single, quality As Single, subobjectid As UInteger, startPath As Boolean, endPath As Boolean, dist As Single)
        ' Sine and cosine of the heading are taken once per part and reused by every extrusion and
        ' array copy.
        Dim rad_rotation As Single = rotation * Math.PI / 180
        Dim cos_rotation As Single = Math.Cos(rad_rotation)
        Dim sin_rotation As Single = Math.Sin(rad_rotation)
        For i As Integer = 0 To part.Extrusion.Count - 1
            Dim extrusion As Profile.PartExtrusion = part.Extrusion.Values(i)
            'Create Triangles
            Dim maxSegLength As Single = extrusion.MaxSegLength.Length.value
            ' A zero maximum segment length falls back to 10.
            If maxSegLength = 0 Then maxSegLength = 10

            'Vertical Length of segments
            Dim segments As Integer = Int(length / maxSegLength)
            ' Scaling by quality converts back to Integer with rounding: length 95 and max 10 give
            ' 9 segments, and quality 0.6 gives 5.4, stored as 5.
            segments *= quality
            ' Short sections or low quality still get one segment: length 5 with max 10 gives 0
            ' before this guard.
            If segments < 1 Then segments = 1
            ' Segment length is recomputed so the segments cover exactly the section: 95 over 5
            ' segments gives 19.
            maxSegLength = length / segments

            Dim uScale As Single = extrusion.UScale.Length.value
            Dim vScale As Single = extrusion.VScale.Length.value
            ' An extrusion with both scales zero emits no triangles. A negative scale still builds
            ' geometry but leaves that texture offset at zero, since offsets are set only for
            ' scales above zero.
            If uscale <> 0 Or vscale <> 0 Then
                ' Each vertex list j is an open polyline across the track; each pair k, k+1 is
                ' swept into a strip of quads, so a list of n points gives n - 1 strips.
                For j As Integer = 0 To extrusion.Vertices.Count - 1
                    For k As Integer = 0 To extrusion.Vertices(j).Vertex.Count - 2
                        ' The offsets locate the start of segment s along the heading and restart
                        ' at zero for every strip.
                        Dim x_off As Single = 0
                        Dim y_off As Single = 0
                        Dim u_off As Single = 0
                        Dim v_off As Single = 0
                        ' Each segment yields one quad, split into two triangles below.
                        For s = 0 To segments - 1
                            u_off = 0
                            v_off = 0
                            If uscale > 0 Then
                                ' Texture u runs on from the path start: with uscale 5, dist 40
                                ' and segment length 19, segment 2 starts at u offset (2·19 +
                                ' 40)/5 = 15.6.
                                u_off = s * (maxSegLength / uscale)
                                u_off += dist / uscale
                            End If
                            If vscale > 0 Then
                                ' v decreases along the track, in step with the 1 - V flip applied
                                ' to the profile's own V.
                                v_off = -s * (maxSegLength / vscale)
                                v_off -= dist / vscale
                            End If
                            'Get points
                            Dim x1, x2 As Single
                            Dim z1, z2 As Single

                            x1 = extrusion.Vertices(j).Vertex(k).Point.X.value
                            x2 = extrusion.Vertices(j).Vertex(k + 1).Point.X.value

                            'First Triangle
                            z1 = 0.0F * maxSegLength
                            ' The near edge lies at zero along the section, so only the profile x
                            ' is rotated.
                            z2 = 0.0F * maxSegLength
                            'Rotate Each Point
                            Dim rot_x1, rot_y1, rot_x2, rot_y2 As Single
                            ' Profile x is turned by the heading into the ground plane: at heading
                            ' 90, x = 2 gives (0, 2).
                            rot_x1 = cos_rotation * x1
                            rot_y1 = 0 + sin_rotation * x1
                            rot_x2 = cos_rotation * x2
                            rot_y2 = 0 + sin_rotation * x2

                            'Origin Translation
                            rot_x1 += origin_x + x_off
                            ' Adds the section start and the distance already covered by earlier
                            ' segments of this strip.
                            rot_y1 += origin_y + y_off
                            rot_x2 += origin_x + x_off
                            rot_y2 += origin_y + y_off

                            'Create vertices
                            Dim v11 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, extrusion.Vertices(j).Vertex(k).Point.Y.value + org_y, rot_y1, extrusion.Vertices(j).Vertex(k).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k).UVPoint.V.value + v_off)
                            Dim v12 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, extrusion.Vertices(j).Vertex(k + 1).Point.Y.value + org_y, rot_y2, extrusion.Vertices(j).Vertex(k + 1).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k + 1).UVPoint.V.value + v_off)

                            'Second Triangle
                            If uscale > 0 Then
                                ' Texture offsets for the far edge use s + 1, so neighbouring
                                ' segments share coordinates along their common edge.
                                u_off = (s + 1) * (maxSegLength / uscale)
                                u_off += dist / uscale
                            End If
                            If vscale > 0 Then
                                v_off = -(s + 1) * (maxSegLength / vscale)
                                v_off -= dist / vscale
                            End If
                            ' The far edge lies one segment length forward.
                            z1 = 1.0F * maxSegLength
                            z2 = 1.0F * maxSegLength
                            'Rotate Each Point
                            rot_x1 = cos_rotation * x1 - (sin_rotation * z1)
                            ' Same rotation as the near edge with z added along the heading: at
                            ' heading 90, x = 2 and segment length 10 give (-10, 2) before
                            ' translation.
                            rot_y1 = 0 + sin_rotation * x1 + (cos_rotation * z1)
                            rot_x2 = cos_rotation * x2 - (sin_rotation * z2)
                            rot_y2 = 0 + sin_rotation * x2 + (cos_rotation * z2)

                            'Origin Translation
                            rot_x1 += origin_x + x_off
                            rot_y1 += origin_y + y_off
                            rot_x2 += origin_x + x_off
                            rot_y2 += origin_y + y_off

                            'Create vertices
                            Dim v22 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, extrusion.Vertices(j).Vertex(k + 1).Point.Y.value + org_y, rot_y2, extrusion.Vertices(j).Vertex(k + 1).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k + 1).UVPoint.V.value + v_off)
                            Dim v21 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, extrusion.Vertices(j).Vertex(k).Point.Y.value + org_y, rot_y1, extrusion.Vertices(j).Vertex(k).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k).UVPoint.V.value + v_off)

                            'Create triangles
                            Dim tri1 As New Mesh.MeshLod.MeshSubObject.MeshTriangle(extrusion.Material.MatName.value, extrusion.SmoothGroup.Group.value, v11, v22, v12)
                            ' The quad v11, v12, v22, v21 is split along v11–v22 into two
                            ' triangles with matching winding.
                            Dim tri2 As New Mesh.MeshLod.MeshSubObject.MeshTriangle(extrusion.Material.MatName.value, extrusion.SmoothGroup.Group.value, v11, v21, v22)

                            'Add triangles
                            fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri1)
                            fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri2)

                            'New Y Offset
                            x_off -= maxSegLength * Math.Sin(rad_rotation)
                            ' Moves the segment start one segment length along the heading, the
                            ' same step the far edge used, so the next quad begins at this quad's
                            ' far edge.
                            y_off += maxSegLength * Math.Cos(rad_rotation)
                        Next
                    Next
                Next
            End If
        Next

        ' End shapes are triangle strips: each run of three consecutive points k, k+1, k+2 forms
        ' one triangle, so n points give n - 2 triangles and lists under three points give none.
        For Each endPart As Profile.PartEndShape In part.EndShape.Values
            ' Heading plus 180 degrees, in radians, used only by the end cap.
            Dim endRotation As Single = (180 + rotation) * Math.PI / 180
            ' Start caps are drawn only on the first path item and only for end shapes marked
            ' AtStart; their points are used without rotation or translation, with u and v both
            ' flipped.
            If startPath And Not endPart.AtStart.IsNull Then
                For j As Integer = 0 To endPart.Vertices.Count - 1
                    For k As Integer = 0 To endPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = endPart.Vertices(j).Vertex(k).Point.X.value
                        y1 = endPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = endPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = endPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = endPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = endPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = endPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = endPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = endPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = endPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = endPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x1, y1, z1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x2, y2, z2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x3, y3, z3, 1 - u3, 1 - v3)
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(endPart.Material.MatName.value, endPart.SmoothGroup.Group.value, v1p, v2p, v3p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            End If
            ' End caps are drawn only on the last path item and only for end shapes marked AtEnd.
            If endPath And Not endPart.AtEnd.IsNull Then
                For j As Integer = 0 To endPart.Vertices.Count - 1
                    For k As Integer = 0 To endPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = endPart.Vertices(j).Vertex(k).Point.X.value
                        y1 = endPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = endPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = endPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = endPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = endPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = endPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = endPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = endPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = endPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = endPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        'Now, reverse the values
                        x1 = -x1
                        ' Negating x and z turns the cap half a turn about the vertical, so it
                        ' faces back along the section.
                        x2 = -x2
                        x3 = -x3
                        z1 = -z1
                        z2 = -z2
                        z3 = -z3

                        'Rotate Each Point
                        Dim rot_x1, rot_y1, rot_x2, rot_y2, rot_x3, rot_y3 As Single
                        ' Only x is turned by endRotation; z is added unturned. At heading 0,
                        ' endRotation is pi and a cap point (x, z) lands at (x, -z) before the
                        ' bridge.
                        rot_x1 = Math.Cos(endRotation) * x1
                        rot_y1 = z1 + Math.Sin(endRotation) * x1

                        rot_x2 = Math.Cos(endRotation) * x2
                        rot_y2 = z2 + Math.Sin(endRotation) * x2

                        rot_x3 = Math.Cos(endRotation) * x3
                        rot_y3 = z3 + Math.Sin(endRotation) * x3

                        'Create bridge
                        Dim rot_bridge_x, rot_bridge_y As Single
                        ' The bridge is the section's end point, length along the heading with
                        ' skew included: length 100 at heading 90 gives (-100, 0).
                        rot_bridge_x = -length * Math.Sin(rad_rotation)
                        rot_bridge_y = length * Math.Cos(rad_rotation)

                        rot_x1 += origin_x + rot_bridge_x
                        rot_y1 += origin_y + rot_bridge_y
                        rot_x2 += origin_x + rot_bridge_x
                        rot_y2 += origin_y + rot_bridge_y
                        rot_x3 += origin_x + rot_bridge_x
                        rot_y3 += origin_y + rot_bridge_y

                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, y1, rot_y1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, y2, rot_y2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x3, y3, rot_y3, 1 - u3, 1 - v3)
                        ' Vertices go in the order 1, 3, 2, the reverse of the start cap, so the
                        ' end cap's winding is reversed.
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(endPart.Material.MatName.value, endPart.SmoothGroup.Group.value, v1p, v3p, v2p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            End If
        Next

        ' Array parts repeat their triangles at each interval along the section, counted from the
        ' path start so the spacing carries across sections.
        For Each arrayPart As Profile.PartArray In part.Array.Values
            Dim arrayInterval As Single = arrayPart.Interval.Length.value
            Dim arrayOffset As Single = arrayPart.Offset.Length.value
            Dim nextArrayPos As Single = dist
            ' Interval must be positive: with zero or a negative interval this loop never ends
            ' once dist is above zero. Otherwise it brings dist into the range (0, interval], and
            ' the first copy goes where the spacing from the path start falls next: dist 23 with
            ' interval 10 gives 7, dist 25 gives 5, and dist 20 gives 10.
            Do While (nextArrayPos - arrayInterval > 0)
                nextArrayPos -= arrayInterval
            Loop
            If nextArrayPos > 0 And nextArrayPos < arrayInterval Then nextArrayPos = arrayInterval - nextArrayPos
            ' The offset is added after the phase is found, so it can push the first copy past
            ' length, in which case this section gets no copies.
            nextArrayPos += arrayOffset

            For arrayPos As Single = nextArrayPos To length Step arrayInterval

                'Gen array triangles
                For j As Integer = 0 To arrayPart.Vertices.Count - 1
                    ' As with end caps, array vertex lists are strips of consecutive triples.
                    For k As Integer = 0 To arrayPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = arrayPart.Vertices(j).Vertex(k).Point.X.value
                        ' y is height and is neither rotated nor offset.
                        y1 = arrayPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = arrayPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = arrayPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = arrayPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = arrayPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = arrayPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = arrayPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = arrayPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = arrayPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = arrayPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = arrayPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = arrayPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = arrayPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = arrayPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        ' Copies stand arrayPos along the section, turned by its heading and moved
                        ' to its origin, as the extrusions are.
                        Dim rot_x1 As Single = cos_rotation * x1 - sin_rotation * (z1 + arrayPos) + origin_x
                        Dim rot_x2 As Single = cos_rotation * x2 - sin_rotation * (z2 + arrayPos) + origin_x
                        Dim rot_x3 As Single = cos_rotation * x3 - sin_rotation * (z3 + arrayPos) + origin_x
                        z1 = sin_rotation * x1 + cos_rotation * (z1 + arrayPos) + origin_y
                        z2 = sin_rotation * x2 + cos_rotation * (z2 + arrayPos) + origin_y
                        z3 = sin_rotation * x3 + cos_rotation * (z3 + arrayPos) + origin_y
                        x1 = rot_x1
                        x2 = rot_x2
                        ' x and z now hold ground-plane positions; z becomes the point's third
                        ' coordinate.
                        x3 = rot_x3


                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x1, y1, z1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x2, y2, z2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x3, y3, z3, 1 - u3, 1 - v3)
                        ' UVs are flipped on both axes with no offset, so every copy uses the same
                        ' texture area.
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(arrayPart.Material.MatName.value, arrayPart.SmoothGroup.Group.value, v1p, v2p, v3p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            Next
        Next

    End Sub


   
    ''' <summary>
    ''' Curve counterpart of GenerateStraight: the same walk over levels, first-level distance bonus
    ''' and part lookup, passing radius and angle instead of length and skew.
    ''' </summary>
    Private Sub GenerateCurve(radius As Single, angle As Single, origin_x As Single, origin_y As Single, rotation As Single, pathLen As Single, startPath As Boolean, endPath As Boolean, dist As Single)
        Dim idx As Integer = 0
        For Each detail As Profile.ProfileDetailLevel In fProfile.Lods.Lod.Values
            Dim distance As Single = detail.Distance.distance.value
            If idx = 0 Then
                distance += pathLen \ 2
            End If
            fMesh.AddLod(distance)
            'Generate Object
            Dim parentTag As String = detail.LodObject.Tag
            For Each partName As String In detail.LodObject.Part.ConvertAll(Function(u) u.PartName.value)
                If fProfile.Parts(partName) Then
                    Dim part As Profile.ProfilePart = fProfile.Parts.Part(partName)
                    If Not detail.LodObject.IsDropPart(part.Tag) And part.Drop.IsNull Then
                        GenerateCurvePart(parentTag, detail.LodObject.Origin.X.value, detail.LodObject.Origin.Y.value, detail.LodObject.Origin.Z.value, "", part, radius, angle, origin_x, origin_y, rotation, distance, detail.Quality.perc.value / 100, detail.LodObject.SubObjectId.Id.value, startPath, endPath, dist)
                    End If
                Else
                    MsgBox("Unknown part '" + partName + "'")
                End If
            Next
            For Each subobject As Profile.LodObject In detail.LodObject.Children.Values
                For Each partName As String In subobject.Part.ConvertAll(Function(u) u.PartName.value)
                    If fProfile.Parts(partName) Then
                        Dim part As Profile.ProfilePart = fProfile.Parts.Part(partName)
                        If Not subobject.IsDropPart(part.Tag) And part.Drop.IsNull Then
                            GenerateCurvePart(subobject.Tag, subobject.Origin.X.value, subobject.Origin.Y.value, subobject.Origin.Z.value, parentTag, part, radius, angle, origin_x, origin_y, rotation, distance, detail.Quality.perc.value / 100, subobject.SubObjectId.Id.value, startPath, endPath, dist)
                        End If
                    Else
                        MsgBox("Unknown part '" + partName + "'")
                    End If
                Next
            Next
            idx += 1
        Next
    End Sub

    Private Sub GenerateCurvePart(name As String, org_x As Single, org_y As Single, org_z As Single, parent As String, part As Profile.ProfilePart, radius As Single, angle As Single, origin_x As Single, origin_y As Single, rotation As Single, distance As Single, quality As Single, subobjectid As UInteger, startPath As Boolean, endPath As Boolean, dist As Single)
        ' Arc length from the absolute radius and angle, so curves to either side get the same
        ' positive length: radius 50 and angle -90 give about 78.54.
        Dim length As Single = 2 * Math.PI * Math.Abs(radius) / 360 * Math.Abs(angle)
        Dim rad_rotation As Single = rotation * Math.PI / 180
        Dim cos_rotation As Single = Math.Cos(rad_rotation)
        Dim sin_rotation As Single = Math.Sin(rad_rotation)
        For Each extrusion As Profile.PartExtrusion In part.Extrusion.Values
            'Create Triangles
            Dim minSegAngle As Single = extrusion.MinSegAngle.Angle.value
            Dim maxSegLength As Single = extrusion.MaxSegLength.Length.value
            If maxSegLength = 0 Then maxSegLength = 10

            ' The minimum segment angle is kept at 0.01 degrees or more, which also keeps the
            ' division below away from zero.
            If minSegAngle < 0.01 Then minSegAngle = 0.01

            'Vertical Length of segments
            Dim segments As Integer = Math.Abs(angle / minSegAngle)
            ' Starts with one segment per minSegAngle, at least 2: angle 90 with minSegAngle 5
            ' gives 18.
            If segments < 2 Then segments = 2

            Dim lenAngle As Single = angle / segments
            Dim lenLength As Single = 2 * Math.PI * radius / 360 * lenAngle
            ' Segments grow two at a time until each arc piece is no longer than maxSegLength:
            ' radius 500 and angle 90 span 785.4, 78 segments are 10.07 each, so the loop stops at
            ' 80 with 9.82 each.
            While lenLength > maxSegLength
                segments += 2
                lenAngle = angle / segments
                lenLength = 2 * Math.PI * radius / 360 * lenAngle
            End While

            'Vertical Length of segments
            segments *= quality
            ' Quality then scales the count, keeping at least one segment: 80 at quality 0.5 gives
            ' 40.
            If segments < 1 Then segments = 1

            'Recheck segments
            lenAngle = angle / segments
            ' Angle and arc length per segment follow the final count: 40 segments of a 90 degree,
            ' radius 500 curve give 2.25 degrees and about 19.63 each.
            lenLength = 2 * Math.PI * radius / 360 * lenAngle

            Dim uScale As Single = extrusion.UScale.Length.value
            Dim vScale As Single = extrusion.VScale.Length.value
            If uscale <> 0 Or vscale <> 0 Then
                For j As Integer = 0 To extrusion.Vertices.Count - 1
                    For k As Integer = 0 To extrusion.Vertices(j).Vertex.Count - 2
                        For s = 0 To segments - 1
                            Dim u_off As Single = 0
                            Dim v_off As Single = 0
                            If uscale > 0 Then
                                ' Texture offsets here start at zero at the curve's start; dist is
                                ' not added as it is on straights.
                                u_off = s * (lenLength / uscale)
                            End If
                            If vscale > 0 Then
                                v_off = -s * (lenLength / vscale)
                            End If

                            Dim x1, y1, x2, y2 As Single
                            x1 = extrusion.Vertices(j).Vertex(k).Point.X.value
                            x2 = extrusion.Vertices(j).Vertex(k + 1).Point.X.value

                            Dim z1, z2 As Single
                            'Circle Translation
                            z1 = -radius + Math.Cos(s * lenAngle * Math.PI / 180) * (x1 + radius)
                            ' Points turn about a centre lying -radius across the track: at angle
                            ' a, profile x maps to lateral -R + cos(a)(x+R) and forward
                            ' sin(a)(x+R). With R 50 and a 90, x = 0 lands at (-50, 50), the chord
                            ' end GenerateShape uses. Here z holds the lateral and y the forward
                            ' coordinate.
                            z2 = -radius + Math.Cos(s * lenAngle * Math.PI / 180) * (x2 + radius)
                            y1 = 0 + Math.Sin(s * lenAngle * Math.PI / 180) * (x1 + radius)
                            y2 = 0 + Math.Sin(s * lenAngle * Math.PI / 180) * (x2 + radius)

                            'Rotate Each Point
                            Dim rot_x1, rot_y1, rot_x2, rot_y2 As Single
                            ' Same heading rotation as on straights, with z as the lateral and y
                            ' as the forward coordinate.
                            rot_x1 = cos_rotation * z1 - sin_rotation * y1
                            rot_y1 = 0 + sin_rotation * z1 + Math.Cos(rad_rotation) * y1
                            rot_x2 = cos_rotation * z2 - sin_rotation * y2
                            rot_y2 = 0 + sin_rotation * z2 + cos_rotation * y2

                            'Origin Translation
                            rot_x1 += origin_x
                            rot_y1 += origin_y
                            rot_x2 += origin_x
                            rot_y2 += origin_y

                            'Create vertices
                            Dim v11 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, extrusion.Vertices(j).Vertex(k).Point.Y.value + org_y, rot_y1, extrusion.Vertices(j).Vertex(k).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k).UVPoint.V.value + v_off)
                            Dim v12 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, extrusion.Vertices(j).Vertex(k + 1).Point.Y.value + org_y, rot_y2, extrusion.Vertices(j).Vertex(k + 1).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k + 1).UVPoint.V.value + v_off)

                            'Second Triangle
                            If uscale > 0 Then
                                u_off = (s + 1) * (lenLength / uscale)
                            End If
                            If vscale > 0 Then
                                v_off = -(s + 1) * (lenLength / vscale)
                            End If

                            ' The far edge of segment s sits at angle (s+1)·lenAngle, which is the
                            ' next segment's near edge, so strips join without gaps.
                            z1 = -radius + Math.Cos((s + 1) * lenAngle * Math.PI / 180) * (x1 + radius)
                            z2 = -radius + Math.Cos((s + 1) * lenAngle * Math.PI / 180) * (x2 + radius)
                            y1 = 0 + Math.Sin((s + 1) * lenAngle * Math.PI / 180) * (x1 + radius)
                            y2 = 0 + Math.Sin((s + 1) * lenAngle * Math.PI / 180) * (x2 + radius)


                            'Rotate Each Point
                            rot_x1 = cos_rotation * z1 - sin_rotation * y1
                            rot_y1 = 0 + sin_rotation * z1 + cos_rotation * y1
                            rot_x2 = cos_rotation * z2 - sin_rotation * y2
                            rot_y2 = 0 + sin_rotation * z2 + cos_rotation * y2

                            'Origin Translation
                            rot_x1 += origin_x
                            rot_y1 += origin_y
                            rot_x2 += origin_x
                            rot_y2 += origin_y

                            'Create vertices
                            Dim v22 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, extrusion.Vertices(j).Vertex(k + 1).Point.Y.value + org_y, rot_y2, extrusion.Vertices(j).Vertex(k + 1).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k + 1).UVPoint.V.value + v_off)
                            Dim v21 As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, extrusion.Vertices(j).Vertex(k).Point.Y.value + org_y, rot_y1, extrusion.Vertices(j).Vertex(k).UVPoint.U.value + u_off, 1 - extrusion.Vertices(j).Vertex(k).UVPoint.V.value + v_off)

                            'Create triangles
                            Dim tri1 As New Mesh.MeshLod.MeshSubObject.MeshTriangle(extrusion.Material.MatName.value, extrusion.SmoothGroup.Group.value, v11, v22, v12)
                            Dim tri2 As New Mesh.MeshLod.MeshSubObject.MeshTriangle(extrusion.Material.MatName.value, extrusion.SmoothGroup.Group.value, v11, v21, v22)
                            ' Face normals are computed per triangle here, ahead of the vertex
                            ' normals computed in GenerateShape.
                            tri1.CalcFaceNormal()
                            tri2.CalcFaceNormal()

                            'Add triangles
                            fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri1)
                            fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri2)
                        Next
                    Next
                Next
            End If
        Next

        For Each endPart As Profile.PartEndShape In part.EndShape.Values
            ' Start caps on curves are placed as on straights, untransformed.
            If startPath And Not endPart.AtStart.IsNull Then
                For j As Integer = 0 To endPart.Vertices.Count - 1
                    For k As Integer = 0 To endPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = endPart.Vertices(j).Vertex(k).Point.X.value
                        y1 = endPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = endPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = endPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = endPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = endPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = endPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = endPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = endPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = endPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = endPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x1, y1, z1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x2, y2, z2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x3, y3, z3, 1 - u3, 1 - v3)
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(endPart.Material.MatName.value, endPart.SmoothGroup.Group.value, v1p, v2p, v3p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            End If
            ' The end cap faces back along the curve's exit heading, rotation plus angle.
            Dim endRotation As Single = (180 + rotation + angle) * Math.PI / 180
            If endPath And Not endPart.AtEnd.IsNull Then
                For j As Integer = 0 To endPart.Vertices.Count - 1
                    For k As Integer = 0 To endPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = endPart.Vertices(j).Vertex(k).Point.X.value
                        y1 = endPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = endPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = endPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = endPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = endPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = endPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = endPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = endPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = endPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = endPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = endPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = endPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        'Now, reverse the values
                        x1 = -x1
                        x2 = -x2
                        x3 = -x3
                        z1 = -z1
                        z2 = -z2
                        z3 = -z3

                        'Rotate Each Point
                        Dim rot_x1, rot_y1, rot_x2, rot_y2, rot_x3, rot_y3 As Single
                        rot_x1 = Math.Cos(endRotation) * x1
                        rot_y1 = z1 + Math.Sin(endRotation) * x1

                        rot_x2 = Math.Cos(endRotation) * x2
                        rot_y2 = z2 + Math.Sin(endRotation) * x2

                        rot_x3 = Math.Cos(endRotation) * x3
                        rot_y3 = z3 + Math.Sin(endRotation) * x3

                        'Create bridge
                        Dim bridge_x, bridge_y, rot_bridge_x, rot_bridge_y As Single
                        ' Bridge to the curve's end point, using the same chord and rotation as
                        ' the pose update in GenerateShape.
                        bridge_x = -(radius - radius * Math.Cos(angle * Math.PI / 180))
                        bridge_y = radius * Math.Sin(angle * Math.PI / 180)
                        rot_bridge_x = Math.Cos(rad_rotation) * bridge_x - Math.Sin(rad_rotation) * bridge_y
                        rot_bridge_y = 0 + Math.Sin(rad_rotation) * bridge_x + Math.Cos(rad_rotation) * bridge_y

                        rot_x1 += origin_x + rot_bridge_x
                        rot_y1 += origin_y + rot_bridge_y
                        rot_x2 += origin_x + rot_bridge_x
                        rot_y2 += origin_y + rot_bridge_y
                        rot_x3 += origin_x + rot_bridge_x
                        rot_y3 += origin_y + rot_bridge_y

                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x1, y1, rot_y1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x2, y2, rot_y2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(rot_x3, y3, rot_y3, 1 - u3, 1 - v3)
                        ' Reversed winding, as for the straight end cap.
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(endPart.Material.MatName.value, endPart.SmoothGroup.Group.value, v1p, v3p, v2p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            End If
        Next

        For Each arrayPart As Profile.PartArray In part.Array.Values
            Dim arrayInterval As Single = arrayPart.Interval.Length.value
            Dim arrayOffset As Single = arrayPart.Offset.Length.value
            ' As on a straight, the first copy goes where the spacing from the path start falls
            ' next.
            Dim nextArrayPos As Single = dist
            Do While (nextArrayPos - arrayInterval > 0)
                nextArrayPos -= arrayInterval
            Loop
            If nextArrayPos > 0 And nextArrayPos < arrayInterval Then nextArrayPos = arrayInterval - nextArrayPos
            nextArrayPos += arrayOffset

            ' A zero interval makes this loop endless whenever the offset is at most length.
            For arrayPos As Single = nextArrayPos To length Step arrayInterval

                'Gen array triangles
                For j As Integer = 0 To arrayPart.Vertices.Count - 1
                    For k As Integer = 0 To arrayPart.Vertices(j).Vertex.Count - 3
                        'Generate triangle
                        Dim x1, y1, z1, u1, v1 As Single
                        Dim x2, y2, z2, u2, v2 As Single
                        Dim x3, y3, z3, u3, v3 As Single

                        'Get points
                        x1 = arrayPart.Vertices(j).Vertex(k).Point.X.value
                        y1 = arrayPart.Vertices(j).Vertex(k).Point.Y.value
                        z1 = arrayPart.Vertices(j).Vertex(k).Point.Z.value
                        u1 = arrayPart.Vertices(j).Vertex(k).UVPoint.U.value
                        v1 = arrayPart.Vertices(j).Vertex(k).UVPoint.V.value

                        x2 = arrayPart.Vertices(j).Vertex(k + 1).Point.X.value
                        y2 = arrayPart.Vertices(j).Vertex(k + 1).Point.Y.value
                        z2 = arrayPart.Vertices(j).Vertex(k + 1).Point.Z.value
                        u2 = arrayPart.Vertices(j).Vertex(k + 1).UVPoint.U.value
                        v2 = arrayPart.Vertices(j).Vertex(k + 1).UVPoint.V.value

                        x3 = arrayPart.Vertices(j).Vertex(k + 2).Point.X.value
                        y3 = arrayPart.Vertices(j).Vertex(k + 2).Point.Y.value
                        z3 = arrayPart.Vertices(j).Vertex(k + 2).Point.Z.value
                        u3 = arrayPart.Vertices(j).Vertex(k + 2).UVPoint.U.value
                        v3 = arrayPart.Vertices(j).Vertex(k + 2).UVPoint.V.value

                        ' Each copy's angle is its share of the arc: arrayPos 39.27 on a 78.54
                        ' long, 90 degree curve gives 45 degrees.
                        Dim rad_array_angle As Single = (arrayPos / length) * angle * Math.PI / 180
                        'Rotate x and z 
                        Dim rot_x1, rot_z1, rot_x2, rot_z2, rot_x3, rot_z3 As Single
                        rot_x1 = Math.Cos(rad_array_angle) * x1
                        rot_z1 = z1 + Math.Sin(rad_array_angle) * x1
                        rot_x2 = Math.Cos(rad_array_angle) * x2
                        rot_z2 = z2 + Math.Sin(rad_array_angle) * x2
                        rot_x3 = Math.Cos(rad_array_angle) * x3
                        rot_z3 = z3 + Math.Sin(rad_array_angle) * x3

                        'Rotate y and z
                        Dim rot_angle As Single = rad_array_angle + rotation * Math.PI / 180
                        ' The copy is turned by its arc angle plus the heading, using x and z as
                        ' read from the profile.
                        rot_x1 = 0 + Math.Cos(rot_angle) * (x1 - 0) - Math.Sin(rot_angle) * (z1 - 0)
                        rot_z1 = 0 + Math.Sin(rot_angle) * (x1 - 0) + Math.Cos(rot_angle) * (z1 - 0)
                        rot_x2 = 0 + Math.Cos(rot_angle) * (x2 - 0) - Math.Sin(rot_angle) * (z2 - 0)
                        rot_z2 = 0 + Math.Sin(rot_angle) * (x2 - 0) + Math.Cos(rot_angle) * (z2 - 0)
                        rot_x3 = 0 + Math.Cos(rot_angle) * (x3 - 0) - Math.Sin(rot_angle) * (z3 - 0)
                        rot_z3 = 0 + Math.Sin(rot_angle) * (x3 - 0) + Math.Cos(rot_angle) * (z3 - 0)

                        x1 = rot_x1
                        z1 = rot_z1
                        x2 = rot_x2
                        z2 = rot_z2
                        x3 = rot_x3
                        z3 = rot_z3

                        'Create bridge
                        Dim bridge_x, bridge_y, rot_bridge_x, rot_bridge_y As Single
                        ' Bridge to the arc point at the copy's angle in the curve's local frame:
                        ' radius 50 at 45 degrees gives (-14.64, 35.36), which is then turned by
                        ' the heading.
                        bridge_x = -(radius - radius * Math.Cos(rad_array_angle))
                        bridge_y = radius * Math.Sin(rad_array_angle)
                        rot_bridge_x = Math.Cos(rad_rotation) * bridge_x - Math.Sin(rad_rotation) * bridge_y
                        rot_bridge_y = 0 + Math.Sin(rad_rotation) * bridge_x + Math.Cos(rad_rotation) * bridge_y

                        x1 += origin_x + rot_bridge_x
                        z1 += origin_y + rot_bridge_y
                        x2 += origin_x + rot_bridge_x
                        z2 += origin_y + rot_bridge_y
                        x3 += origin_x + rot_bridge_x
                        z3 += origin_y + rot_bridge_y


                        'Create the triangle
                        Dim v1p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x1, y1, z1, 1 - u1, 1 - v1)
                        Dim v2p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x2, y2, z2, 1 - u2, 1 - v2)
                        Dim v3p As New Mesh.MeshLod.MeshSubObject.MeshTriangle.MeshPoint(x3, y3, z3, 1 - u3, 1 - v3)
                        ' UVs are flipped on both axes with no offset, as for straight array
                        ' copies.
                        Dim tri As New Mesh.MeshLod.MeshSubObject.MeshTriangle(arrayPart.Material.MatName.value, arrayPart.SmoothGroup.Group.value, v1p, v2p, v3p)

                        fMesh.AddTriangle(name, part.Tag, org_x, org_y, org_z, parent, distance, subobjectid, tri)
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the ShapeFile from the last GenerateShape call in binary form; before any call it is
    ''' the empty file created with the field.
    ''' </summary>
    Public Sub Save(filename As String)
        fShapeFile.SaveBinary(filename)
    End Sub

End Class
