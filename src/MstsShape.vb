Public Class MstsShape
    Inherits MstsParameter

    ''' <summary>
    ''' The seventeen section objects below are created once in New and are never replaced by this
    ''' class. Reading fills each one in place through its own ReadFromStream, and AddMesh adds to
    ''' them, so code holding a reference to a section sees later changes. Many sections do replace
    ''' their inner lists when they are read, so references to list entries do not survive a read.
    ''' </summary>
    Public shape_header As MstsShapeHeader
    Public volumes As MstsVolumes
    Public shader_names As MstsShaderNames
    Public texture_filter_names As MstsTextureFilterNames
    Public points As MstsPoints
    Public uv_points As MstsUvPoints
    Public normals As MstsNormals
    Public sort_vectors As MstsSortVectors
    ''' <summary>
    ''' colours and light_materials model only a count and hold no entries, so their counts pass
    ''' through a read and a write unchanged, and AddMesh never alters them.
    ''' </summary>
    Public colours As MstsColours
    ''' <summary>
    ''' matrices is the only table whose Add also records a parent link. That link feeds each
    ''' distance level's hierarchy at the end of every lod in AddMesh.
    ''' </summary>
    Public matrices As MstsMatrices
    Public images As MstsImages
    Public textures As MstsTextures
    Public light_materials As MstsLightMaterials
    ''' <summary>
    ''' light_model_cfgs is the one list section that starts with an entry, so a freshly constructed
    ''' shape writes one configuration even if AddMesh never runs.
    ''' </summary>
    Public light_model_cfgs As MstsLightModelCfgs
    ''' <summary>
    ''' vtx_states is keyed on a matrix position and a light material index, so for each face the
    ''' matrix has to exist before its vtx state is added. Prim states and vertices then store the
    ''' vtx state's position.
    ''' </summary>
    Public vtx_states As MstsVtxStates
    ''' <summary>
    ''' prim_states is keyed on material name and stores positions taken from shader_names, textures
    ''' and vtx_states, so those three have to be filled for a face before its prim state is added,
    ''' which is the order AddMesh follows.
    ''' </summary>
    Public prim_states As MstsPrimStates
    ''' <summary>
    ''' lod_controls holds the sub-objects themselves, with their vertices, vertex sets and
    ''' primitives. AddMesh writes only into its first control.
    ''' </summary>
    Public lod_controls As MstsLodControls

    ''' <summary>
    ''' Every section exists from construction, so AddMesh and the writer can use any of them on a
    ''' shape that was never read. The base constructor receives "shape" as this element's token
    ''' name.
    ''' </summary>
    Public Sub New()
        MyBase.New("shape")
        shape_header = New MstsShapeHeader
        volumes = New MstsVolumes
        shader_names = New MstsShaderNames
        texture_filter_names = New MstsTextureFilterNames
        points = New MstsPoints
        uv_points = New MstsUvPoints
        normals = New MstsNormals
        sort_vectors = New MstsSortVectors
        colours = New MstsColours
        matrices = New MstsMatrices
        images = New MstsImages
        textures = New MstsTextures
        light_materials = New MstsLightMaterials
        light_model_cfgs = New MstsLightModelCfgs
        vtx_states = New MstsVtxStates
        prim_states = New MstsPrimStates
        lod_controls = New MstsLodControls
    End Sub 'New

    ''' <summary>
    ''' Children may come in any order, and each known token is read into its field. The first
    ''' unknown child is passed to ParserUnexpectedChild, and reading of this element stops there.
    ''' The other readers in this file follow the same rule.
    ''' </summary>
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        ' Each pass takes the next child token from PeekStart and hands that same token to the
        ' matching field's ReadFromStream, so the field reads from that token onward. The loop
        ' ends when IsAtEnd(Token) reports the end of this element.
        Do Until stream.IsAtEnd(Token)
            Dim t As MstsToken = stream.PeekStart
            Select Case t.Name
                ' A section token that appears twice is read a second time into the same field.
                ' Sections whose reader starts a new list then keep only the later copy, while a
                ' reader that appends, such as sort_vectors, keeps both.
                Case "shape_header" : shape_header.ReadFromStream(t, stream)
                Case "volumes" : volumes.ReadFromStream(t, stream)
                Case "shader_names" : shader_names.ReadFromStream(t, stream)
                Case "texture_filter_names" : texture_filter_names.ReadFromStream(t, stream)
                Case "points" : points.ReadFromStream(t, stream)
                Case "uv_points" : uv_points.ReadFromStream(t, stream)
                Case "normals" : normals.ReadFromStream(t, stream)
                Case "sort_vectors" : sort_vectors.ReadFromStream(t, stream)
                Case "colours" : colours.ReadFromStream(t, stream)
                Case "matrices" : matrices.ReadFromStream(t, stream)
                Case "images" : images.ReadFromStream(t, stream)
                Case "textures" : textures.ReadFromStream(t, stream)
                Case "light_materials" : light_materials.ReadFromStream(t, stream)
                Case "light_model_cfgs" : light_model_cfgs.ReadFromStream(t, stream)
                Case "vtx_states" : vtx_states.ReadFromStream(t, stream)
                Case "prim_states" : prim_states.ReadFromStream(t, stream)
                Case "lod_controls" : lod_controls.ReadFromStream(t, stream)
                Case Else : ParserUnexpectedChild(t, stream) : Return
            End Select
            ' Runs after every recognised child, so whatever separates one child from the next is
            ' passed over before the next IsAtEnd test and the next PeekStart.
            stream.SkipWhiteSpace()
        Loop
    End Sub

    ''' <summary>
    ''' The write order is fixed and independent of the order read. It is the section order of every
    ''' written shape.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        ' Every section gets the same indent value the shape was given, and every section is
        ' handed to WriteToStream, including those AddMesh never fills, such as colours and
        ' light_materials.
        shape_header.WriteToStream(stream, indent)
        volumes.WriteToStream(stream, indent)
        shader_names.WriteToStream(stream, indent)
        texture_filter_names.WriteToStream(stream, indent)
        points.WriteToStream(stream, indent)
        uv_points.WriteToStream(stream, indent)
        normals.WriteToStream(stream, indent)
        sort_vectors.WriteToStream(stream, indent)
        colours.WriteToStream(stream, indent)
        matrices.WriteToStream(stream, indent)
        images.WriteToStream(stream, indent)
        textures.WriteToStream(stream, indent)
        light_materials.WriteToStream(stream, indent)
        light_model_cfgs.WriteToStream(stream, indent)
        vtx_states.WriteToStream(stream, indent)
        prim_states.WriteToStream(stream, indent)
        lod_controls.WriteToStream(stream, indent)
    End Sub 'WriteContentToStream

    ''' <summary>
    ''' The result depends on flag1 alone, not on any table. New gives flag1 the value 0 through
    ''' MstsDword("flag1", 0), and AddMesh never touches it, so building meshes does not change this
    ''' result. Reading a header, or setting flag1 elsewhere, is what can change it.
    ''' </summary>
    Public Overrides Function HasContent() As Boolean
        Return Not shape_header.flag1.IsNull
    End Function 'OverridesHasContent

    ''' <summary>
    ''' Position and uv go to separate tables, so the two adds do not affect each other. Example:
    ''' corners (0,0,0 with u 0, v 0) and (0,0,0 with u 1, v 0) leave one point and two uv points.
    ''' AddMesh calls this once per face corner and then looks up both indices on its own.
    ''' </summary>
    Public Sub AddVertex(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal u As Single, ByVal v As Single)
        points.Add(x, y, z)
        uv_points.Add(u, v)
    End Sub 'AddVertex

    ''' <summary>
    ''' Converts a mesh into this shape's shared tables (points, uv points, normals, images,
    ''' shaders, filters, textures, vtx states, prim states, matrices) and into sub-objects under
    ''' lod_control(0), with one distance level per distinct lod distance. Every shared table
    ''' ignores a value it already holds, so each face adds its values and then looks their indices
    ''' up. Index 0 of volumes and of lod_control is the entry reserved at the top of this method
    ''' only when both lists were empty before the call.
    ''' </summary>
    Public Sub AddMesh(ByVal aMesh As Mesh)

        '*** put in some dummy shape info for now **
        volumes.Add(0, 0, 0, 0)

        'lods
        lod_controls.Add()

        ' *** add some bounding spheres ***

        Dim MainVol As New Volume

        ' MainVol takes every face vertex of every lod, so the whole-shape sphere written at the
        ' end bounds all detail levels together. Each lod's sub-objects get their own spheres from
        ' vol below.
        For Each lod As Mesh.MeshLod In aMesh.Lod.Values

            'Don't try and process lod if there are no sub_objects (ie empty lod).
            If lod.sub_objects.Count = 0 Then
                ' An empty lod adds no distance level and adds nothing to MainVol. If every lod is
                ' empty, MainVol stays empty, so volSpheres(0) is written with centre (0,0,0) and
                ' radius 0 times 1.05, which is 0. lod_control(0) then exists with no distance
                ' levels.
                Continue For
            End If

            'default distance level contained in lod controls
            With lod_controls.lod_control.Item(0)
                ' distance_level is a Dictionary keyed on the Single distance. Lods with the same
                ' distance therefore write into the same level, and every lookup below uses
                ' lod.distance as the key.
                If Not .distance_levels.Exists(lod.distance) Then
                    ' This Exists check and the one inside MstsDistanceLevels.Add test the same
                    ' thing, so either alone would keep one level per distance. Reaching this line
                    ' means lod.distance is a new key, and the level is created with that distance
                    ' in its dlevel_selection.
                    .Add(lod.distance)
                End If
            End With

            '---------------------------------------------
            For Each mesh_subObject As Mesh.MeshLod.MeshSubObject In lod.sub_objects.Values

                'add matrix
                '*NOTE - ignores mesh rotation specified in tokens
                Dim matrix_idx As UInteger
                ' With a ProfileRef, both the matrix name and the parent name are prefixed with it
                ' and a dot. This keeps sub-objects with the same name under different profiles on
                ' separate matrices. The lookup must use the same prefixed name. A name that is
                ' already present is not added again, so it reuses the first matrix, with that
                ' matrix's origin and parent link.
                If aMesh.ProfileRef <> "" Then
                    ' The parent is looked up by name at the moment the matrix is added. If the
                    ' parent is added later, this matrix's hierarchy entry stays -1.
                    matrices.Add(aMesh.ProfileRef & "." & mesh_subObject.parent, _
                                 aMesh.ProfileRef & "." & mesh_subObject.name, _
                                1, 0, 0, 0, 1, 0, 0, 0, 1, _
                                mesh_subObject.origin_x, mesh_subObject.origin_y, mesh_subObject.origin_z)
                    ' matrix_idx is the first position of the prefixed name, which is either the
                    ' matrix just appended or an earlier one with the same name. It cannot be -1
                    ' because Add has just made sure the name is present. IndexOf declares no
                    ' return type, so its Integer result reaches UInteger by conversion.
                    matrix_idx = matrices.IndexOf(aMesh.ProfileRef & "." & mesh_subObject.name)
                Else
                    ' Without a ProfileRef, names are used as they are. A matrix with a repeated
                    ' name keeps the first origin it was given.
                    matrices.Add(mesh_subObject.parent, mesh_subObject.name, _
                                1, 0, 0, 0, 1, 0, 0, 0, 1, _
                                mesh_subObject.origin_x, mesh_subObject.origin_y, mesh_subObject.origin_z)
                    ' Example: two sub-objects both named "body" without a ProfileRef get the same
                    ' matrix_idx. Their faces then also share vtx states, because vtx states are
                    ' keyed on matrix position and light material index.
                    matrix_idx = matrices.IndexOf(mesh_subObject.name)
                End If

                'add plain linked submesh
                Dim submeshid As UInteger = mesh_subObject.subobjectid

                ' vol bounds only this sub-object's faces. Its centre and radius fill this
                ' sub-object's volume sphere and sort vector once the faces are done.
                Dim vol As New Volume

                ' Both tables append without deduplication and return the new entry's index, so
                ' each sub-object owns one sort vector and one volume sphere. The volume index is
                ' never 0, because a sphere was appended at the start of the method. Both entries
                ' are placeholders that are overwritten after the face loop.
                Dim sort_vector_idx As UInteger = sort_vectors.Add(0, 0, 0)
                ' The sub-object dictionary is keyed by Byte, so submeshid must fit in 0 to 255. A
                ' larger id fails its conversion to the key, outside any Try. The two indices here
                ' become the header's sortVolIdx and volIdx.
                Dim vol_sphere_idx As UInteger = volumes.Add(0, 0, 0, 0)

                'default distance level contained in lod controls
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.Add(submeshid, sort_vector_idx, vol_sphere_idx)

                ' Sub-object 0 keeps flags 0 from the MstsSubObjectHeader constructor, and any
                ' other id gets 1280. When a sub-object id repeats within one distance level, the
                ' assignment just writes the same value again onto the existing sub-object.
                If submeshid <> 0 Then
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.flags.value = 1280
                End If

                ' Records which matrix this sub-object uses. The node map is built from this
                ' later, once the lod's matrix count is final.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.geometry_node_map.Add(matrix_idx)

                ' Parts only group faces here. Nothing is stored per part, so faces of every part
                ' of a sub-object land in the same vertices, primitives and bounding volume.
                For Each part As Mesh.MeshLod.MeshSubObject.meshPart In mesh_subObject.parts.Values
                    For i As UInt32 = 0 To part.faces.count - 1
                        Dim face As Mesh.MeshLod.MeshSubObject.MeshTriangle = part.faces.face(i)
                        ' The explicit "= Nothing" resets material for every face. Without an
                        ' initialiser, a Dim inside a loop keeps its value from the previous pass,
                        ' and a failed lookup would silently reuse the previous face's material.
                        Dim material As Mesh.MeshMaterial = Nothing
                        'Do something sensible if msts material not found
                        Try
                            ' If this lookup throws, the message box names the material and
                            ' material stays Nothing. The first member access in the next Try then
                            ' throws as well, the second message box shows it, and the face is
                            ' skipped. The same happens whenever material ends up Nothing.
                            material = aMesh.Materials.Item(face.material)
                        Catch
                            MsgBox("Material not found '" & face.material & "'")
                        End Try
                        ' A face that fails anywhere in this block is reported and skipped.
                        ' Entries already added to the shared tables for that face stay where they
                        ' are.
                        Try
                            'image
                            images.Add(material.image)
                            'shader
                            shader_names.Add(material.shader)
                            ' Every shared table follows the same pattern: Add ignores a value it
                            ' already has, and IndexOf returns the first match. Equal values
                            ' across faces therefore share one index, so two faces using the same
                            ' shader both get its index. The value is present because Add just
                            ' ran, so the conversion to UInt32 does not see -1.
                            Dim shader_idx As UInt32 = shader_names.IndexOf(material.shader)
                            ' subobject_shaders keeps each shader index once per sub-object and
                            ' counts it in numEntries.
                            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.subobject_shaders.Add(shader_idx)
                            'texture filter
                            texture_filter_names.Add(material.filter)
                            'texture
                            Dim image_idx As UInt32 = images.IndexOf(material.image)
                            ' Both positions are looked up only after their Adds have run, so the
                            ' texture is keyed on positions that exist in images and
                            ' texture_filter_names.
                            Dim texture_filter_idx As UInt32 = texture_filter_names.IndexOf(material.filter)
                            ' Textures are matched on the exact image, filter and bias triple. The
                            ' same image with a different mipmap bias gets its own texture entry.
                            textures.Add(image_idx, texture_filter_idx, material.mipMapLodBias)
                            ' texture_idx is used only when this face's material name creates a
                            ' new prim state. If the name is already present, prim_states.Add
                            ' ignores the texture passed in, even when this material's image,
                            ' filter or bias differs.
                            Dim texture_idx As UInteger = textures.IndexOf(image_idx, texture_filter_idx, material.mipMapLodBias)

                            'vtx state
                            vtx_states.Add(matrix_idx, material.lightMatIdx)
                            ' Faces with the same matrix and light material index share one vtx
                            ' state. This index drives the vertex sort and the vertex sets, so a
                            ' sub-object gets one vertex set per distinct lightMatIdx it uses.
                            Dim vtx_state_idx As UInteger = vtx_states.IndexOf(matrix_idx, material.lightMatIdx)

                            'prim state
                            prim_states.Add(material.name, shader_idx, texture_idx, material.zBias, vtx_state_idx, material.alphaTestMode, 0, material.zBufMode)
                            Dim prim_state_idx As UInteger = prim_states.prim_state.Count
                            ' Prim states are keyed on the material name alone. The first material
                            ' added under a name fixes that prim state's shader, texture, zBias,
                            ' vtx state and modes, and later materials with the same name reuse
                            ' it. prim_state_idx1 is that name's position and keys this face's
                            ' primitive.
                            Dim prim_state_idx1 As UInteger = prim_states.IndexOf(material.name)
                            'vertices
                            vol.Add(face.vertex1.x, face.vertex1.y, face.vertex1.z)
                            ' Every corner widens the sub-object's box. A corner shared by several
                            ' faces is added again for each face, which leaves the box and radius
                            ' unchanged.
                            vol.Add(face.vertex2.x, face.vertex2.y, face.vertex2.z)
                            vol.Add(face.vertex3.x, face.vertex3.y, face.vertex3.z)

                            MainVol.Add(face.vertex1.x, face.vertex1.y, face.vertex1.z)
                            MainVol.Add(face.vertex2.x, face.vertex2.y, face.vertex2.z)
                            MainVol.Add(face.vertex3.x, face.vertex3.y, face.vertex3.z)

                            'vertices
                            Me.AddVertex(face.vertex1.x, face.vertex1.y, face.vertex1.z, face.vertex1.u, face.vertex1.v)
                            ' Points and uv points are deduplicated separately on exact Single
                            ' equality, so one vertex's point index and uv index generally differ.
                            Me.AddVertex(face.vertex2.x, face.vertex2.y, face.vertex2.z, face.vertex2.u, face.vertex2.v)
                            Me.AddVertex(face.vertex3.x, face.vertex3.y, face.vertex3.z, face.vertex3.u, face.vertex3.v)


                            'normal
                            normals.Add(face.normal.nx, face.normal.ny, face.normal.nz)
                            ' Normals are stored rounded to 3 decimals and matched on rounded
                            ' values, so normals that round alike share one entry. Example: nx
                            ' 0.70711 and 0.7072 both become 0.707. The face normal goes into the
                            ' trilist's normal_idxs, and the vertex normals go into the vertices.
                            normals.Add(face.vertex1.nx, face.vertex1.ny, face.vertex1.nz)
                            normals.Add(face.vertex2.nx, face.vertex2.ny, face.vertex2.nz)
                            normals.Add(face.vertex3.nx, face.vertex3.ny, face.vertex3.nz)

                            ' The face normal was added just above with the same values, so this
                            ' lookup returns a position rather than -1. That position is stored as
                            ' the first value of the triangle's normal_idxs pair.
                            Dim iface_normal_idx As Integer = normals.IndexOf(face.normal.nx, face.normal.ny, face.normal.nz)

                            ' These lookups run after the matching adds, so each one finds either
                            ' the entry just added or an equal earlier entry.
                            Dim vertex_point_idx_1 As Integer = points.IndexOf(face.vertex1.x, face.vertex1.y, face.vertex1.z)
                            Dim vertex_point_idx_2 As Integer = points.IndexOf(face.vertex2.x, face.vertex2.y, face.vertex2.z)
                            Dim vertex_point_idx_3 As Integer = points.IndexOf(face.vertex3.x, face.vertex3.y, face.vertex3.z)

                            ' Vertex normal lookups round to 3 decimals just as normals.Add did.
                            ' Two corners whose normals differ only after the third decimal
                            ' therefore get the same normal index, and they can merge into one
                            ' vertex in Vertices.Add when their other indices also match.
                            Dim vertex_normal_idx_1 As Integer = normals.IndexOf(face.vertex1.nx, face.vertex1.ny, face.vertex1.nz)
                            Dim vertex_normal_idx_2 As Integer = normals.IndexOf(face.vertex2.nx, face.vertex2.ny, face.vertex2.nz)
                            Dim vertex_normal_idx_3 As Integer = normals.IndexOf(face.vertex3.nx, face.vertex3.ny, face.vertex3.nz)

                            ' uv lookups use exact Single equality. Two corners at the same
                            ' position with different uv values get different uv indices and
                            ' therefore become separate vertices. This keeps texture seams split.
                            Dim vertex_uvpoint_idx_1 As Integer = uv_points.IndexOf(face.vertex1.u, face.vertex1.v)
                            Dim vertex_uvpoint_idx_2 As Integer = uv_points.IndexOf(face.vertex2.u, face.vertex2.v)
                            Dim vertex_uvpoint_idx_3 As Integer = uv_points.IndexOf(face.vertex3.u, face.vertex3.v)

                            ' Vertices.Add returns the index of an existing vertex with the same
                            ' vtx state, point, uv and normal, so triangles that share a corner
                            ' share one vertex. The prim state is stored on a new vertex but is
                            ' not part of the match. These indices are pre-sort positions that
                            ' SortVertices rewrites later.
                            Dim idx1 As Long = lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).vertices.Add(prim_state_idx1, vtx_state_idx, vertex_point_idx_1, vertex_normal_idx_1, vertex_uvpoint_idx_1)
                            Dim idx2 As Long = lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).vertices.Add(prim_state_idx1, vtx_state_idx, vertex_point_idx_2, vertex_normal_idx_2, vertex_uvpoint_idx_2)
                            Dim idx3 As Long = lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).vertices.Add(prim_state_idx1, vtx_state_idx, vertex_point_idx_3, vertex_normal_idx_3, vertex_uvpoint_idx_3)

                            ' Each sub-object has one primitive per prim state. The dictionary is
                            ' keyed on prim_state_idx1 and Add ignores a key it already holds, so
                            ' all faces of one material gather into one indexed trilist. The
                            ' prim_item lookups on the next lines need this Add to have run.
                            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.Add(prim_state_idx1)
                            ' Each triangle adds 3 vertex indices, 2 normal_idxs values and 1
                            ' flag. VertexCount and the geometry_info counts depend on this 3:2:1
                            ' ratio.
                            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.prim_item(prim_state_idx1).indexed_trilist.vertex_idxs.Add(idx1, idx2, idx3)

                            ' normal_idxs stores the face normal's index followed by a 3, and its
                            ' num rises by one. Example: 5 triangles write num 5 followed by 10
                            ' values.
                            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.prim_item(prim_state_idx1).indexed_trilist.normal_idxs.Add(iface_normal_idx)
                            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.prim_item(prim_state_idx1).indexed_trilist.flags.Add(0)
                        Catch ex As Exception
                            ' The handler covers only the current face, and the loop carries on
                            ' with the next one. The totals computed after the loop derive from
                            ' normal_idxs and prim_item, so a face that failed before its
                            ' normal_idxs.Add is not counted there.
                            MsgBox(ex.ToString)
                        End Try
                    Next
                Next

                '---------------------------------------------
                'sort the vertices by vtx state
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).SortVertices()
                '---------------------------------------------
                'update geom info

                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.geometry_nodes.Add(0)

                '---------------------------------------------

                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.faceNormals.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.VertexCount
                ' vertex_sets here is the list SortVertices rebuilt above, with one set per run of
                ' equal vtx state. So txLightCmds is the number of distinct vtx states in this
                ' sub-object, and it is only correct after that sort. The sort itself has to run
                ' once every face of the sub-object is in, because it reorders vertices and
                ' rewrites the trilist indices.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.txLightCmds.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).vertex_sets.vertex_set.Count
                ' VertexCount is the triangle count, so trilistIdxs is the number of vertex
                ' indices. Example: 10 triangles spread over 2 prim states give faceNormals 10,
                ' trilistIdxs 30 and trilists 2. The cullable_prims counts below take the same
                ' three values.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.trilistIdxs.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.VertexCount * 3
                ' trilists counts prim items, that is, one for each distinct prim state position
                ' used by this sub-object's faces.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.trilists.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.prim_item.Count
                ' geometry_node(0) exists because geometry_nodes.Add(0) ran above. That Add
                ' ignores a second 0, so rebuilding does not add another node.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.geometry_nodes.geometry_node(0).cullable_prims.numFlatSections.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.VertexCount
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.geometry_nodes.geometry_node(0).cullable_prims.numPrimIdxs.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.VertexCount * 3
                ' numPrims overwrites the default of 1 from the MstsCullablePrims constructor with
                ' the number of prim items in this sub-object.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).sub_object_header.geometry_info.geometry_nodes.geometry_node(0).cullable_prims.numPrims.value = _
                    lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(submeshid).primitives.prim_item.Count

                '----
                'update volume 
                volumes.volSpheres(vol_sphere_idx).vector.x.value = vol.Centre.X
                ' vol_sphere_idx and sort_vector_idx come from the placeholder adds above, so
                ' these writes fill this sub-object's own entries. The sort vector is the sphere's
                ' centre.
                volumes.volSpheres(vol_sphere_idx).vector.y.value = vol.Centre.Y
                volumes.volSpheres(vol_sphere_idx).vector.z.value = vol.Centre.Z
                ' The sub-object's radius is written as measured. Only the whole-shape sphere at
                ' index 0 gets the 5% widening applied after the lod loop.
                volumes.volSpheres(vol_sphere_idx).radius.value = vol.Radius

                sort_vectors.vector.Item(sort_vector_idx).x.value = vol.Centre.X
                sort_vectors.vector.Item(sort_vector_idx).y.value = vol.Centre.Y
                sort_vectors.vector.Item(sort_vector_idx).z.value = vol.Centre.Z

            Next

            '---------------------------------------------

            For Each subobject As MstsLodControls.MstsLodControl.MstsDistanceLevel.MstsSubObjects.MstsSubObject In lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object.Values
                ' sub_object_id is the key this sub-object was stored under, so this lookup
                ' returns the same sub-object being iterated.
                Dim subobject_idx As UInteger = subobject.sub_object_header.sub_object_id.value
                ' This runs after every sub-object of the lod has added its matrix. The node map
                ' is sized to every matrix known at this point, filled with -1, and set to 0 at
                ' each matrix the sub-object uses. Example: 3 matrices, with the sub-object using
                ' matrix 1, give -1, 0, -1.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(subobject_idx).sub_object_header.geometry_info.geometry_node_map.Initialise(matrices.matrix.Count)
                ' The node map is sized by the matrices known when this lod finishes. A lod
                ' processed before later lods add matrices keeps a shorter map and hierarchy than
                ' the lods processed after it.
                lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).sub_objects.sub_object(subobject_idx).sub_object_header.geometry_info.geometry_node_map.Update()
            Next

            ' The hierarchy gets one entry per matrix: the parent's matrix index, or -1 when the
            ' parent name was not present as that matrix was added. Example: "a" with no parent,
            ' then "b" under "a", gives -1, 0.
            lod_controls.lod_control(0).distance_levels.distance_level(lod.distance).distance_level_header.hierarchy.Update(matrices.GetHierarchy)
        Next

        'update main volume
        volumes.volSpheres(0).vector.x.value = MainVol.Centre.X
        ' volSpheres(0) is the sphere appended at the start of the method when volumes was empty
        ' before the call. MainVol spans every face of every lod.
        volumes.volSpheres(0).vector.y.value = MainVol.Centre.Y
        volumes.volSpheres(0).vector.z.value = MainVol.Centre.Z
        ' The radius is widened by 5%. Example: a radius of 20 is written as 21.
        volumes.volSpheres(0).radius.value = MainVol.Radius * 1.05

    End Sub

#Region "Shape file structure classes"

    ''' <summary>
    ''' Holds the two header flags, with flag1 required on read and flag2 optional. Its own
    ''' HasContent returns False, while MstsShape.HasContent reads flag1 directly.
    ''' </summary>
    Public Class MstsShapeHeader
        Inherits MstsParameter
        ''' <summary>
        ''' The null state of flag1 is what MstsShape.HasContent tests to decide whether the shape
        ''' has content.
        ''' </summary>
        Public flag1 As MstsDword
        Public flag2 As MstsDword

        Public Sub New()
            MyBase.New("shape_header")
            flag1 = New MstsDword("flag1", 0)
            flag2 = New MstsDword("flag2", 0)
        End Sub 'New

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function 'OverridesHasContent

        ''' <summary>
        ''' flag2 is optional on read. WriteContentToStream writes it only when it is not null.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadDword(flag1)
            ' IsAtEnd(Token) being True after flag1 means the header held a single value, and
            ' flag2 then keeps the value it already had.
            If Not stream.IsAtEnd(Token) Then
                stream.ReadDword(flag2)
            End If
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteDword(flag1)
            If Not flag2.IsNull Then
                stream.WriteDword(flag2)
            End If
        End Sub 'WriteContentToStream
    End Class


    ''' <summary>
    ''' A plain list of bounding spheres addressed by position. Sub-object headers store positions
    ''' into it as volIdx and sortVolIdx, and AddMesh fills placeholder entries in place, so entries
    ''' are never reordered or removed by this class.
    ''' </summary>
    Public Class MstsVolumes
        Inherits MstsParameter
        ''' <summary>
        ''' Add keeps num in step with the list during a build, and WriteContentToStream recounts it
        ''' from the list before writing.
        ''' </summary>
        Public num As MstsUint
        Public volSpheres As List(Of MstsVolSphere)

        Public Sub New()
            MyBase.New("volumes")
            num = New MstsUint("num", 0)
            volSpheres = New List(Of MstsVolSphere)
        End Sub

        ''' <summary>
        ''' Returns the index of the appended sphere. There is no deduplication, so each call adds a
        ''' new sphere.
        ''' </summary>
        Public Function Add(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal r As Single) As Integer
            ' The return value is taken before the append, so it is the new sphere's position.
            ' Example: on an empty table the first call returns 0 and the second returns 1.
            Add = volSpheres.Count
            volSpheres.Add(New MstsVolSphere(x, y, z, r))
            num.value += 1
        End Function

        Public Overrides Function HasContent() As Boolean
            Return volSpheres.Count > 0
        End Function

        ''' <summary>
        ''' Reading discards the spheres held before. Positions returned by earlier Add calls then
        ''' refer to whatever spheres the file supplies at those positions.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
            volSpheres = New List(Of MstsVolSphere)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "vol_sphere"
                        Dim vs As New MstsVolSphere
                        vs.ReadFromStream(t, stream)
                        volSpheres.Add(vs)
                    Case Else
                        ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        ''' <summary>
        ''' num is reset from the list on every write. The same holds for the other tables that
        ''' assign num before writing, so a count read from a file is not carried over.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = volSpheres.Count
            stream.WriteUint(num)
            For Each vsub As MstsVolSphere In volSpheres
                vsub.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' One sphere, written as a centre vector followed by a radius, and read back in the same
        ''' order.
        ''' </summary>
        Public Class MstsVolSphere
            Inherits MstsParameter
            Public vector As MstsVector
            Public radius As MstsFloat

            ''' <summary>
            ''' Used when reading. The zero centre and radius are replaced by readcontentfromstream.
            ''' </summary>
            Public Sub New()
                MyBase.New("vol_sphere")
                vector = New MstsVector
                radius = New MstsFloat("radius", 0)
            End Sub

            Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal r As Single)
                MyBase.New("vol_sphere")
                vector = New MstsVector(x, y, z)
                radius = New MstsFloat("radius", r)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' The centre is a nested vector element, so its token is peeked and handed to the
                ' vector's reader, while the radius is a bare float read directly from the stream.
                Dim t As MstsToken = stream.PeekStart
                vector.ReadFromStream(t, stream)
                stream.ReadFloat(radius)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                vector.WriteToStream(stream, indent)
                stream.WriteFloat(radius)
            End Sub
        End Class

    End Class


    ''' <summary>
    ''' Shader names addressed by position. Prim states store these positions as shaderIdx, and
    ''' subobject_shaders lists them per sub-object, so entries are only ever appended during a
    ''' build.
    ''' </summary>
    Public Class MstsShaderNames
        Inherits MstsParameter
        Public num As MstsUint
        Public named_shader As List(Of MstsNamedShader)

        Public Sub New()
            MyBase.New("shader_names")
            num = New MstsUint("num", 0)
            named_shader = New List(Of MstsNamedShader)
        End Sub

        ''' <summary>
        ''' Matches the exact string. A name already present is not added again, so earlier indices
        ''' stay stable.
        ''' </summary>
        Public Sub Add(ByVal shader_name As String)
            ' The new entry is built before the search and dropped when an equal name is found.
            Dim NamedShader As New MstsNamedShader(shader_name)
            Dim found As Boolean = False
            For Each entry As MstsNamedShader In named_shader
                If entry.shader_name.value = shader_name Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then named_shader.Add(NamedShader)
        End Sub

        ''' <summary>
        ''' Returns the position of the first match, or -1 when the name is absent.
        ''' </summary>
        Public Function IndexOf(ByVal shader_name As String) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To named_shader.Count - 1
                If named_shader.Item(i).shader_name.value = shader_name Then
                    SearchIndex = i
                    Exit For
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return named_shader.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reading starts a new list, so names added before are discarded. Entries are kept in
            ' file order with duplicates included, because this reader appends directly instead of
            ' going through Add.
            stream.ReadUint(num)
            named_shader = New List(Of MstsNamedShader)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "named_shader"
                        ' The empty name is a placeholder that the entry's own reader overwrites.
                        Dim ns As New MstsNamedShader("")
                        ns.ReadFromStream(t, stream)
                        named_shader.Add(ns)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = named_shader.Count
            stream.WriteUint(num)
            For Each ns As MstsNamedShader In named_shader
                ns.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' A named_shader element holding one string. Its constructor argument becomes shader_name.
        ''' </summary>
        Public Class MstsNamedShader
            Inherits MstsParameter
            Public shader_name As MstsString
            Public Sub New(ByVal shader As String)
                MyBase.New("named_shader")
                shader_name = New MstsString("shader_name", shader)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(shader_name)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(shader_name)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Follows the same add-then-look-up scheme as shader names, keyed on the filter name. Textures
    ''' store these positions as filterMode.
    ''' </summary>
    Public Class MstsTextureFilterNames
        Inherits MstsParameter
        Public num As MstsUint
        Public named_filter_mode As List(Of MstsNamedFilterMode)

        Public Sub New()
            MyBase.New("texture_filter_names")
            num = New MstsUint("num", 0)
            named_filter_mode = New List(Of MstsNamedFilterMode)
        End Sub

        ''' <summary>
        ''' Matches the exact string, and a name already present is not added again. Example: adding
        ''' "A", "B", "A" leaves two entries, and IndexOf("A") returns 0.
        ''' </summary>
        Public Sub Add(ByVal name As String)
            Dim NamedFilterMode As New MstsNamedFilterMode(name)
            Dim found As Boolean = False
            For Each entry As MstsNamedFilterMode In named_filter_mode
                If entry.filter_name.value = name Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then named_filter_mode.Add(NamedFilterMode)
        End Sub

        ''' <summary>
        ''' Returns the first position whose filter name equals the argument, or -1 when none does.
        ''' </summary>
        Public Function IndexOf(ByVal name As String) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To named_filter_mode.Count - 1
                If named_filter_mode.Item(i).filter_name.value = name Then
                    SearchIndex = i
                    Exit For
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return named_filter_mode.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
            ' Reading replaces the list and keeps the file's entries in order, duplicates
            ' included, since Add is not used here.
            named_filter_mode = New List(Of MstsNamedFilterMode)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "named_filter_mode"
                        Dim ns As New MstsNamedFilterMode("")
                        ns.ReadFromStream(t, stream)
                        named_filter_mode.Add(ns)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = named_filter_mode.Count
            stream.WriteUint(num)
            For Each ns As MstsNamedFilterMode In named_filter_mode
                ns.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' A named_filter_mode element holding one string. Its constructor argument becomes
        ''' filter_name, whose inner label is "filter_mode".
        ''' </summary>
        Public Class MstsNamedFilterMode
            Inherits MstsParameter
            Public filter_name As MstsString
            Public Sub New(ByVal shader As String)
                MyBase.New("named_filter_mode")
                filter_name = New MstsString("filter_mode", shader)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(filter_name)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(filter_name)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Model-space positions shared by every sub-object, addressed by position. Vertices store
    ''' these positions as pointIdx, so an entry's position must not change once a vertex refers to
    ''' it.
    ''' </summary>
    Public Class MstsPoints
        Inherits MstsParameter
        Public num As MstsUint
        Public pointList As List(Of MstsPoint)

        Public Sub New()
            MyBase.New("points")
            num = New MstsUint("num", 0)
            pointList = New List(Of MstsPoint)
        End Sub

        ''' <summary>
        ''' Uses exact Single equality. A point that is already present is not added again, so
        ''' callers take its index from IndexOf.
        ''' </summary>
        Public Sub Add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            If IndexOf(x, y, z) = -1 Then
                pointList.Add(New MstsPoint(x, y, z))
            End If
        End Sub

        Public Sub Add(ByVal point As MstsPoint)
            ' Goes through the coordinate overload, so points read from a file follow the same
            ' duplicate rule as points added during a build.
            Add(point.x.value, point.y.value, point.z.value)
        End Sub

        ''' <summary>
        ''' A linear scan with exact equality, so each Add costs time in proportion to the table
        ''' size. Building n distinct points takes on the order of n squared comparisons. The first
        ''' match wins.
        ''' </summary>
        Public Function IndexOf(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Integer
            For i As Integer = 0 To pointList.Count - 1
                If pointList.Item(i).x.value = x And _
                    pointList.Item(i).y.value = y And _
                    pointList.Item(i).z.value = z Then
                    IndexOf = i
                    Exit Function
                End If
            Next
            IndexOf = -1
        End Function

        Public Overrides Function HasContent() As Boolean
            Return pointList.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
            pointList = New List(Of MstsPoint)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "point"
                        ' The point is created at the origin and then filled by its own reader
                        ' before it is added.
                        Dim p As New MstsPoint(0, 0, 0)
                        p.ReadFromStream(t, stream)
                        ' Reading goes through Add, so a point equal to an earlier point in the
                        ' file is stored once. The count written later comes from the list, not
                        ' from the num read here.
                        Me.Add(p)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = pointList.Count
            stream.WriteUint(num)
            For Each c As MstsPoint In pointList
                c.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' One point written as three floats, x, y and z, and read back in the same order.
        ''' </summary>
        Public Class MstsPoint
            Inherits MstsParameter
            Implements IComparable(Of MstsPoint)

            Public x As MstsFloat
            Public y As MstsFloat
            Public z As MstsFloat

            Public Sub New(ByVal point_x As Single, ByVal point_y As Single, ByVal point_z As Single)
                MyBase.New("point")
                x = New MstsFloat("x", point_x)
                y = New MstsFloat("y", point_y)
                z = New MstsFloat("z", point_z)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(x)
                stream.ReadFloat(y)
                stream.ReadFloat(z)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(x)
                stream.WriteFloat(y)
                stream.WriteFloat(z)
            End Sub

            ''' <summary>
            ''' Returns a Boolean converted to Integer: -1 when all three coordinates are equal, 0
            ''' otherwise.
            ''' </summary>
            Public Function CompareTo(ByVal other As MstsPoint) As Integer Implements System.IComparable(Of MstsPoint).CompareTo
                Return (x.value = other.x.value And y.value = other.y.value And z.value = other.z.value)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Texture coordinates shared by every sub-object. Each vertex built here stores exactly one
    ''' position into this table, inside its vertex_uvs.
    ''' </summary>
    Public Class MstsUvPoints
        Inherits MstsParameter
        Public num As MstsUint
        Public uv_point As List(Of MstsUvPoint)

        Public Sub New()
            MyBase.New("uv_points")
            num = New MstsUint("Num", 0)
            uv_point = New List(Of MstsUvPoint)
        End Sub 'New

        Public Sub Add(ByVal u As Single, ByVal v As Single)
            ' Both coordinates are compared as exact Singles, and a pair already held is skipped.
            ' Example: adding (0.5, 1) twice leaves one entry at position 0.
            If IndexOf(u, v) = -1 Then
                uv_point.Add(New MstsUvPoint(u, v))
            End If
        End Sub

        Public Sub Add(ByVal uvPoint As MstsUvPoint)
            Add(uvPoint.u.value, uvPoint.v.value)
        End Sub

        ''' <summary>
        ''' Returns the first position holding exactly (u, v), or -1.
        ''' </summary>
        Public Function IndexOf(ByVal u As Single, ByVal v As Single) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To uv_point.Count - 1
                If uv_point.Item(i).u.value = u And uv_point.Item(i).v.value = v Then
                    SearchIndex = i
                    Exit For
                End If
            Next
            IndexOf = SearchIndex

        End Function

        Public Overrides Function HasContent() As Boolean
            Return uv_point.Count > 0
        End Function 'OverridesHasContent

        ''' <summary>
        ''' Reading goes through Add, so pairs repeated in the file collapse into one entry, and the
        ''' list can end up shorter than the file's count.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            uv_point = New List(Of MstsUvPoint)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "uv_point"
                        Dim uvp As New MstsUvPoint
                        uvp.ReadFromStream(t, stream)
                        Me.Add(uvp)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = uv_point.Count
            stream.WriteUint(num)
            For Each up As MstsUvPoint In uv_point
                up.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' One texture coordinate pair, u then v, in both reading and writing.
        ''' </summary>
        Public Class MstsUvPoint
            Inherits MstsParameter
            Implements IComparable(Of MstsUvPoint)

            Public u As MstsFloat
            Public v As MstsFloat

            Public Sub New()
                MyBase.New("uv_point")
                u = New MstsFloat("u", 0)
                v = New MstsFloat("v", 0)
            End Sub

            Public Sub New(ByVal point_u As Single, ByVal point_v As Single)
                MyBase.New("uv_point")
                u = New MstsFloat("u", point_u)
                v = New MstsFloat("v", point_v)
            End Sub


            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(u)
                stream.ReadFloat(v)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(u)
                stream.WriteFloat(v)
            End Sub

            Public Function CompareTo(ByVal other As MstsUvPoint) As Integer Implements System.IComparable(Of MstsUvPoint).CompareTo
                ' Follows the same pattern as MstsPoint.CompareTo: the Boolean equality of both
                ' coordinates converted to Integer, giving -1 for equal and 0 otherwise.
                Return (u.value = other.u.value And v.value = other.v.value)
            End Function

        End Class
    End Class

    ''' <summary>
    ''' Direction vectors shared by every sub-object. Vertices store a position here as normalIdx,
    ''' and each triangle stores its face normal's position in normal_idxs.
    ''' </summary>
    Public Class MstsNormals
        Inherits MstsParameter
        Public num As MstsUint
        Public vector As List(Of MstsVector)

        Public Sub New()
            MyBase.New("normals")
            num = New MstsUint("Num", 0)
            vector = New List(Of MstsVector)
        End Sub

        ''' <summary>
        ''' Stores the rounded vector and skips it when an equal rounded vector is already present.
        ''' A later IndexOf with the unrounded values still finds it.
        ''' </summary>
        Public Sub Add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            ' The vector to store is rounded first, but the duplicate check passes the unrounded
            ' values and relies on IndexOf rounding both sides.
            Dim mstsVector As New MstsVector(Math.Round(x, 3), Math.Round(y, 3), Math.Round(z, 3))
            If Me.IndexOf(x, y, z) = -1 Then
                vector.Add(mstsVector)
            End If
        End Sub

        ''' <summary>
        ''' Both sides are rounded to 3 decimals before comparing, so unrounded stored values and
        ''' rounded queries match when they round the same.
        ''' </summary>
        Public Function IndexOf(ByVal nx As Single, ByVal ny As Single, ByVal nz As Single) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To vector.Count - 1
                Dim nrml As MstsVector = vector.Item(i)
                If Math.Round(nrml.x.value, 3) = Math.Round(nx, 3) And _
                                Math.Round(nrml.y.value, 3) = Math.Round(ny, 3) And _
                                Math.Round(nrml.z.value, 3) = Math.Round(nz, 3) Then
                    SearchIndex = i
                    ' Setting i to the count ends the loop once Next runs, so the first matching
                    ' entry is the one returned.
                    i = vector.Count
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return vector.Count > 0
        End Function 'OverridesHasContent

        ''' <summary>
        ''' Reading neither rounds nor merges, so the file's normals keep their order and indices.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            vector = New List(Of MstsVector)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "vector"
                        Dim v As New MstsVector
                        v.ReadFromStream(t, stream)
                        Me.vector.Add(v)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = vector.Count
            stream.WriteUint(num)
            For Each v As MstsVector In vector
                v.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream
    End Class

    ''' <summary>
    ''' Three floats in a vector element, used by normals, sort vectors and sphere centres alike.
    ''' </summary>
    Public Class MstsVector
        Inherits MstsParameter
        Implements IComparable(Of MstsVector)
        Public x As MstsFloat
        Public y As MstsFloat
        Public z As MstsFloat

        Public Sub New()
            MyBase.New("vector")
            x = New MstsFloat("x", 0)
            y = New MstsFloat("y", 0)
            z = New MstsFloat("z", 0)
        End Sub

        Public Sub New(ByVal vX As Single, ByVal vY As Single, ByVal vZ As Single)
            MyBase.New("vector")
            x = New MstsFloat("x", vX)
            y = New MstsFloat("y", vY)
            z = New MstsFloat("z", vZ)
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(x)
            stream.ReadFloat(y)
            stream.ReadFloat(z)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(x)
            stream.WriteFloat(y)
            stream.WriteFloat(z)
        End Sub

        ''' <summary>
        ''' Returns -1 when all three components are equal and 0 otherwise, the same
        ''' Boolean-to-Integer pattern as the point classes.
        ''' </summary>
        Public Function CompareTo(ByVal other As MstsVector) As Integer Implements System.IComparable(Of MstsVector).CompareTo
            Return (x.value = other.x.value And y.value = other.y.value And z.value = other.z.value)
        End Function

    End Class

    ''' <summary>
    ''' AddMesh appends one vector per sub-object here, with no deduplication. Sub-object headers
    ''' refer to them through sortVolIdx.
    ''' </summary>
    Public Class MstsSortVectors
        Inherits MstsParameter
        ''' <summary>
        ''' The list is created at its declaration rather than in New. Reading appends to it instead
        ''' of replacing it, so vectors present before a read are kept ahead of the file's.
        ''' </summary>
        Public vector As New List(Of MstsVector)
        Public num As MstsUint

        Public Sub New()
            MyBase.New("sort_vectors")
            num = New MstsUint("num", 0)
        End Sub 'New

        ''' <summary>
        ''' Returns the new vector's position, taken before the append. Example: the third call on
        ''' an empty table returns 2.
        ''' </summary>
        Public Function Add(ByVal x As Single, ByVal y As Single, ByVal z As Single) As UInteger
            Dim v As New MstsVector(x, y, z)
            Add = Convert.ToUInt32(vector.Count)
            vector.Add(v)
            num.value += 1
        End Function

        Public Overrides Function HasContent() As Boolean
            ' Tests num rather than the list. After a read, num holds the count from the file, and
            ' after AddMesh it counts the appended vectors.
            Return num.value > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "vector"
                        Dim v As New MstsVector
                        v.ReadFromStream(t, stream)
                        Me.vector.Add(v)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = vector.Count
            stream.WriteUint(num)
            For Each v As MstsVector In vector
                v.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

    End Class

    ''' <summary>
    ''' Only the count is modelled, with no list of colours. The count read is written back as it
    ''' is.
    ''' </summary>
    Public Class MstsColours
        Inherits MstsParameter
        Public num As MstsUint

        Public Sub New()
            MyBase.New("colours")
            num = New MstsUint("Num", 0)
        End Sub 'New

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(num)
        End Sub 'WriteContentToStream
    End Class

    ''' <summary>
    ''' Named transforms addressed by position. Vtx states store these positions as matrixIdx, and
    ''' each sub-object's geometry node map marks the ones it uses.
    ''' </summary>
    Public Class MstsMatrices
        Inherits MstsParameter
        Public num As MstsUint
        Public matrix As List(Of MstsMatrix)
        Private fHierarchy As New List(Of Integer)

        Public Sub New()
            MyBase.New("matrices")
            num = New MstsUint("num", 0)
            matrix = New List(Of MstsMatrix)
        End Sub 'New

        ''' <summary>
        ''' A name that is already present is ignored, together with its parent and values. For a
        ''' new name, the parent's current index is appended to fHierarchy, so fHierarchy stays
        ''' parallel to matrix.
        ''' </summary>
        Public Sub Add(ByVal parent As String, ByVal name As String, _
                       ByVal m11 As Single, ByVal m12 As Single, ByVal m13 As Single, _
                       ByVal m21 As Single, ByVal m22 As Single, ByVal m23 As Single, _
                       ByVal m31 As Single, ByVal m32 As Single, ByVal m33 As Single, _
                       ByVal m41 As Single, ByVal m42 As Single, ByVal m43 As Single)
            'check existing
            Dim m As New MstsMatrix(name, m11, m12, m13, m21, m22, m23, m31, m32, m33, m41, m42, m43)
            If IndexOf(name) = -1 Then
                matrix.Add(m)
                ' Entry i of fHierarchy belongs to matrix i, and is -1 when the parent was absent.
                ' Parents must be added before their children for the link to resolve.
                fHierarchy.Add(IndexOf(parent))
            End If
        End Sub

        ''' <summary>
        ''' Compares each matrix's Tag with the name. The build constructor passes the name as the
        ''' second base argument, and the reader passes the token's Tag. No return type is declared,
        ''' so callers receive the Integer as an Object.
        ''' </summary>
        Public Function IndexOf(ByVal name As String)
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To matrix.Count - 1
                If matrix.Item(i).Tag = name Then
                    SearchIndex = i
                    i = matrix.Count
                End If
            Next
            Return SearchIndex
        End Function

        ''' <summary>
        ''' Returns the live list. MstsHierarchy.Update copies its values into its own entries.
        ''' </summary>
        Public ReadOnly Property GetHierarchy() As List(Of Integer)
            Get
                Return fHierarchy
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return matrix.Count > 0
        End Function 'OverridesHasContent

        ''' <summary>
        ''' Reading fills matrix only. fHierarchy is filled only by Add.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reading replaces the matrices, and each one takes its name from its token's Tag, so
            ' IndexOf can find matrices read from a file by that name.
            matrix = New List(Of MstsMatrix)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "matrix"
                        Dim m As New MstsMatrix(t.Tag)
                        m.ReadFromStream(t, stream)
                        matrix.Add(m)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = matrix.Count
            stream.WriteUint(num)
            For Each m As MstsMatrix In matrix
                m.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' Twelve floats: a 3x3 block, m11 to m33, followed by m41 to m43. AddMesh passes the
        ''' identity block and puts the sub-object origin in the last three values.
        ''' </summary>
        Public Class MstsMatrix
            Inherits MstsParameter
            Public m11 As MstsFloat
            Public m12 As MstsFloat
            Public m13 As MstsFloat

            Public m21 As MstsFloat
            Public m22 As MstsFloat
            Public m23 As MstsFloat

            Public m31 As MstsFloat
            Public m32 As MstsFloat
            Public m33 As MstsFloat

            Public m41 As MstsFloat
            Public m42 As MstsFloat
            Public m43 As MstsFloat

            ''' <summary>
            ''' These are placeholder values. readcontentfromstream overwrites all twelve.
            ''' </summary>
            Public Sub New(ByVal name As String)
                MyBase.New("matrix", name)
                m11 = New MstsFloat("m11", 1)
                m12 = New MstsFloat("m12", 0)
                m13 = New MstsFloat("m13", 0)

                m21 = New MstsFloat("m11", 1)
                m22 = New MstsFloat("m12", 0)
                m23 = New MstsFloat("m13", 0)

                m31 = New MstsFloat("m11", 1)
                m32 = New MstsFloat("m12", 0)
                m33 = New MstsFloat("m13", 0)

                m41 = New MstsFloat("m11", 1)
                m42 = New MstsFloat("m12", 0)
                m43 = New MstsFloat("m13", 0)
            End Sub 'New

            Public Sub New(ByVal name As String, _
                           ByVal _m11 As Single, ByVal _m12 As Single, ByVal _m13 As Single, _
                           ByVal _m21 As Single, ByVal _m22 As Single, ByVal _m23 As Single, _
                           ByVal _m31 As Single, ByVal _m32 As Single, ByVal _m33 As Single, _
                           ByVal _m41 As Single, ByVal _m42 As Single, ByVal _m43 As Single)
                MyBase.New("matrix", name)
                m11 = New MstsFloat("m11", _m11)
                m12 = New MstsFloat("m12", _m12)
                m13 = New MstsFloat("m13", _m13)

                m21 = New MstsFloat("m21", _m21)
                m22 = New MstsFloat("m22", _m22)
                m23 = New MstsFloat("m23", _m23)

                m31 = New MstsFloat("m31", _m31)
                m32 = New MstsFloat("m32", _m32)
                m33 = New MstsFloat("m33", _m33)

                m41 = New MstsFloat("m41", _m41)
                m42 = New MstsFloat("m42", _m42)
                m43 = New MstsFloat("m43", _m43)
            End Sub 'New

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function 'OverridesHasContent

            ''' <summary>
            ''' Values are read row by row, in the same order WriteContentToStream writes them.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(m11)
                stream.ReadFloat(m12)
                stream.ReadFloat(m13)

                stream.ReadFloat(m21)
                stream.ReadFloat(m22)
                stream.ReadFloat(m23)

                stream.ReadFloat(m31)
                stream.ReadFloat(m32)
                stream.ReadFloat(m33)

                stream.ReadFloat(m41)
                stream.ReadFloat(m42)
                stream.ReadFloat(m43)
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(m11)
                stream.WriteFloat(m12)
                stream.WriteFloat(m13)

                stream.WriteFloat(m21)
                stream.WriteFloat(m22)
                stream.WriteFloat(m23)

                stream.WriteFloat(m31)
                stream.WriteFloat(m32)
                stream.WriteFloat(m33)

                stream.WriteFloat(m41)
                stream.WriteFloat(m42)
                stream.WriteFloat(m43)
            End Sub 'WriteContentToStream
        End Class

    End Class

    ''' <summary>
    ''' Image names addressed by position. Textures store these positions as imageIdx.
    ''' </summary>
    Public Class MstsImages
        Inherits MstsParameter
        Public Num As MstsUint
        Public image As List(Of MstsImage)

        Public Sub New()
            MyBase.New("images")
            Num = New MstsUint("num", 0)
            image = New List(Of MstsImage)
        End Sub

        ''' <summary>
        ''' Matches the exact string, so two materials that use the same image share one entry and
        ''' one texture imageIdx.
        ''' </summary>
        Public Sub Add(ByVal name As String)
            Dim newImage As New MstsImage(name)
            Dim found As Boolean = False
            For Each entry As MstsImage In Me.image
                If entry.image_name.value = name Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then Me.image.Add(newImage)
        End Sub

        ''' <summary>
        ''' Returns the first position holding the name, or -1.
        ''' </summary>
        Public Function IndexOf(ByVal name As String) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To image.Count - 1
                If image.Item(i).image_name.value = name Then
                    SearchIndex = i
                    i = image.Count
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return image.Count > 0
        End Function 'OverridesHasContent

        ''' <summary>
        ''' Reading replaces the list and keeps the file's entries as they are, duplicates included,
        ''' because it appends directly instead of going through Add.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            image = New List(Of MstsImage)
            stream.ReadUint(Num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "image"
                        Dim img As New MstsImage
                        img.ReadFromStream(t, stream)
                        Me.image.Add(img)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            Num.value = image.Count
            stream.WriteUint(Num)
            For Each img As MstsImage In Me.image
                img.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        Public Class MstsImage
            Inherits MstsParameter
            Public image_name As MstsString
            Public Sub New()
                MyBase.New("image")
                image_name = New MstsString("image_name", "")
            End Sub

            ''' <summary>
            ''' The constructor argument becomes the image name.
            ''' </summary>
            Public Sub New(ByVal shader As String)
                MyBase.New("image")
                image_name = New MstsString("image_name", shader)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(image_name)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(image_name)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Each texture combines an image position, a filter position and a mipmap bias. Prim states
    ''' refer to textures by position through tex_idxs.
    ''' </summary>
    Public Class MstsTextures
        Inherits MstsParameter
        Public num As MstsUint
        Public texture As List(Of MstsTexture)

        Public Sub New()
            MyBase.New("textures")
            num = New MstsUint
            texture = New List(Of MstsTexture)
        End Sub 'New

        ''' <summary>
        ''' Matches on the exact image, filter and bias triple, with bias compared as an exact
        ''' Single.
        ''' </summary>
        Public Sub Add(ByVal image_idx As Integer, ByVal filter_idx As Integer, ByVal bias As Single)
            Dim t As New MstsTexture(image_idx, filter_idx, bias)
            Dim found As Boolean = False
            For Each tex As MstsTexture In Me.texture
                If tex.imageIdx.value = image_idx And _
                    tex.filterMode.value = filter_idx And _
                    tex.mipMapLODBias.value = bias Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                texture.Add(t)
            End If
        End Sub

        ''' <summary>
        ''' Uses the same triple match as Add and returns the first position, or -1. Example: after
        ''' Add(2, 0, 0) on an empty table, IndexOf(2, 0, 0) returns 0 and IndexOf(2, 1, 0) returns
        ''' -1.
        ''' </summary>
        Public Function IndexOf(ByVal image_idx As Integer, ByVal filter_idx As Integer, ByVal bias As Single) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To texture.Count - 1
                If texture.Item(i).imageIdx.value = image_idx And _
                                texture.Item(i).filterMode.value = filter_idx And _
                                texture.Item(i).mipMapLODBias.value = bias Then
                    SearchIndex = i
                    Exit For
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return texture.Count > 0
        End Function 'OverridesHasContent

        ''' <summary>
        ''' Reading replaces the list with the file's textures in file order.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            texture = New List(Of MstsTexture)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "texture"
                        Dim tex As New MstsTexture
                        tex.ReadFromStream(t, stream)
                        Me.texture.Add(tex)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = texture.Count
            stream.WriteUint(num)
            For Each tex As MstsTexture In texture
                tex.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream


        ''' <summary>
        ''' Four values in fixed order: imageIdx, filterMode, mipMapLODBias and borderColour. Both
        ''' constructors set borderColour to 0, and it plays no part in matching.
        ''' </summary>
        Public Class MstsTexture
            Inherits MstsParameter
            Public imageIdx As MstsUint
            Public filterMode As MstsUint
            Public mipMapLODBias As MstsFloat
            Public borderColour As MstsDword

            ''' <summary>
            ''' Used when reading. All four values are replaced by readcontentfromstream.
            ''' </summary>
            Public Sub New()
                MyBase.New("texture")
                imageIdx = New MstsUint("imageIdx", 0)
                filterMode = New MstsUint("filtermode", 0)
                mipMapLODBias = New MstsFloat("mipMapLODbias", 0)
                borderColour = New MstsDword("borderColour", 0)
            End Sub 'New

            Public Sub New(ByVal image_idx As UInteger, ByVal filter_idx As UInteger, ByVal bias As Single)
                MyBase.New("texture")
                imageIdx = New MstsUint("imageIdx", image_idx)
                filterMode = New MstsUint("filtermode", filter_idx)
                mipMapLODBias = New MstsFloat("mipMapLODbias", bias)
                borderColour = New MstsDword("borderColour", 0)
            End Sub 'New

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function 'OverridesHasContent

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(imageIdx)
                stream.ReadUint(filterMode)
                stream.ReadFloat(mipMapLODBias)
                stream.ReadDword(borderColour)
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(imageIdx)
                stream.WriteUint(filterMode)
                stream.WriteFloat(mipMapLODBias)
                stream.WriteDword(borderColour)
            End Sub 'WriteContentToStream
        End Class

    End Class

    ''' <summary>
    ''' Like colours, only the count is modelled, and it passes through a read and a write
    ''' unchanged.
    ''' </summary>
    Public Class MstsLightMaterials
        Inherits MstsParameter
        Public num As MstsUint

        Public Sub New()
            MyBase.New("light_materials")
            num = New MstsUint("Num", 0)
        End Sub 'New

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(num)
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(num)
        End Sub 'WriteContentToStream
    End Class

    Public Class MstsLightModelCfgs
        Inherits MstsParameter
        Public num As MstsUint
        Public light_model_cfg As List(Of MstsLightModelCfg)

        ''' <summary>
        ''' A new shape carries one default light_model_cfg holding one uv_op_copy (texAddrIdx 1,
        ''' srcUvIdx 0). Reading replaces the list with the file's entries.
        ''' </summary>
        Public Sub New()
            MyBase.New("light_model_cfgs")
            num = New MstsUint("Num", 0)
            light_model_cfg = New List(Of MstsLightModelCfg)
            light_model_cfg.Add(New MstsLightModelCfg)
        End Sub 'New

        Public Overrides Function HasContent() As Boolean
            Return light_model_cfg.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reading discards the default configuration. A file with no configurations therefore
            ' leaves the list empty, and HasContent returns False.
            light_model_cfg = New List(Of MstsLightModelCfg)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "light_model_cfg"
                        Dim c As New MstsLightModelCfg
                        c.ReadFromStream(t, stream)
                        Me.light_model_cfg.Add(c)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = Me.light_model_cfg.Count
            stream.WriteUint(num)
            For Each c As MstsLightModelCfg In Me.light_model_cfg
                c.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' One configuration: flags, then a nested uv_ops element, in both reading and writing.
        ''' </summary>
        Public Class MstsLightModelCfg
            Inherits MstsParameter
            Public uv_ops As MstsUvOps
            Public flags As MstsDword

            Public Sub New()
                MyBase.New("light_model_cfg")
                uv_ops = New MstsUvOps
                flags = New MstsDword("flags")
            End Sub 'New

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function 'OverridesHasContent

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadDword(flags)
                Dim t As MstsToken = stream.PeekStart
                ' uv_ops is a nested element, so its token is peeked and handed to its reader
                ' after flags has been read directly.
                uv_ops.ReadFromStream(t, stream)
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(flags)
                uv_ops.WriteToStream(stream, indent)
            End Sub 'WriteContentToStream

            ''' <summary>
            ''' The list is typed as MstsParameter, and the reader accepts only uv_op_copy children.
            ''' Any other child ends the read through ParserUnexpectedChild.
            ''' </summary>
            Public Class MstsUvOps
                Inherits MstsParameter
                Public num As MstsUint
                Public uv_op As List(Of MstsParameter)

                Public Sub New()
                    MyBase.New("uv_ops")
                    num = New MstsUint("Num", 0)
                    uv_op = New List(Of MstsParameter)
                    ' A new configuration starts with one copy operation using the default
                    ' indices.
                    uv_op.Add(New MstsUvOpCopy)
                End Sub 'New

                Public Overrides Function HasContent() As Boolean
                    Return True
                End Function 'OverridesHasContent

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    ' Reading discards the default operation, so the list holds exactly what the
                    ' file gives.
                    uv_op = New List(Of MstsParameter)
                    stream.ReadUint(num)
                    Do Until stream.IsAtEnd(Token)
                        Dim t As MstsToken = stream.PeekStart
                        Select Case t.Name
                            Case "uv_op_copy"
                                Dim c As New MstsUvOpCopy
                                c.ReadFromStream(t, stream)
                                Me.uv_op.Add(c)
                            Case Else : ParserUnexpectedChild(t, stream) : Return
                        End Select
                        stream.SkipWhiteSpace()
                    Loop
                End Sub 'readcontentfromstream

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    num.value = Me.uv_op.Count
                    stream.WriteUint(Me.num)
                    For Each c As MstsParameter In uv_op
                        c.WriteToStream(stream, indent)
                    Next
                End Sub 'WriteContentToStream

                ''' <summary>
                ''' Two indices written as texAddrIdx then srcUvIdx, with defaults 1 and 0.
                ''' </summary>
                Public Class MstsUvOpCopy
                    Inherits MstsParameter
                    Public texAddrIdx As MstsUint
                    Public srcUvIdx As MstsUint

                    Public Sub New()
                        MyBase.New("uv_op_copy")
                        texAddrIdx = New MstsUint("texAddrIdx", 1)
                        srcUvIdx = New MstsUint("srcUvIdx", 0)
                    End Sub 'New

                    Public Overrides Function HasContent() As Boolean
                        Return False
                    End Function 'OverridesHasContent

                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                        stream.ReadUint(texAddrIdx)
                        stream.ReadUint(srcUvIdx)
                    End Sub 'readcontentfromstream

                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                        stream.WriteUint(texAddrIdx)
                        stream.WriteUint(srcUvIdx)
                    End Sub 'WriteContentToStream
                End Class

            End Class

        End Class

    End Class

    ''' <summary>
    ''' Each vtx state pairs a matrix position with a light material index. Prim states and vertices
    ''' refer to vtx states by position.
    ''' </summary>
    Public Class MstsVtxStates
        Inherits MstsParameter
        Public num As MstsUint
        Public vtx_state As List(Of MstsVtxState)

        Public Sub New()
            MyBase.New("vtx_states")
            num = New MstsUint("num", 0)
            vtx_state = New List(Of MstsVtxState)
        End Sub

        ''' <summary>
        ''' A vtx state is identified by its matrix and light material index pair. A pair already
        ''' present is not added again.
        ''' </summary>
        Public Sub Add(ByVal matrix_idx As UInteger, ByVal light_mat_idx As Integer)
            If IndexOf(matrix_idx, light_mat_idx) = -1 Then
                vtx_state.Add(New MstsVtxState(matrix_idx, light_mat_idx))
            End If
        End Sub 'Add

        ''' <summary>
        ''' Compares both fields and returns the first match. Example: after Add(0, 2) and Add(1,
        ''' 2), IndexOf(1, 2) returns 1 and IndexOf(0, 0) returns -1.
        ''' </summary>
        Public Function IndexOf(ByVal matrix_idx As UInteger, ByVal light_mat_idx As Integer) As Integer
            Dim SearchIndex As Integer = -1
            For i As Integer = 0 To vtx_state.Count - 1
                Dim v As MstsVtxState = vtx_state.Item(i)
                If v.matrixIdx.value = matrix_idx And _
                   v.lightMatIdx.value = light_mat_idx Then
                    SearchIndex = i
                    i = vtx_state.Count
                End If
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return vtx_state.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reading replaces the list, so the positions held by prim states read from the same
            ' file line up with it.
            vtx_state = New List(Of MstsVtxState)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "vtx_state"
                        Dim c As New MstsVtxState
                        c.ReadFromStream(t, stream)
                        Me.vtx_state.Add(c)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = vtx_state.Count
            stream.WriteUint(num)
            For Each v As MstsVtxState In vtx_state
                v.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' Five values in fixed order. Both constructors set flags, lightCfgIdx and lightFlags to
        ''' 0, 0 and 2, so only matrixIdx and lightMatIdx vary between entries.
        ''' </summary>
        Public Class MstsVtxState
            Inherits MstsParameter
            Public flags As MstsDword
            Public matrixIdx As MstsUint
            Public lightMatIdx As MstsSint
            Public lightCfgIdx As MstsUint
            Public lightFlags As MstsDword

            Public Sub New()
                MyBase.New("vtx_state")
                flags = New MstsDword("flags", 0)
                matrixIdx = New MstsUint("matrixIdx", 0)
                lightMatIdx = New MstsSint("lightMatidx", 0)
                lightCfgIdx = New MstsUint("lightCfgidx", 0)
                lightFlags = New MstsDword("lightFlags", 2)
            End Sub 'New

            Public Sub New(ByVal matrix_idx As UInteger, ByVal light_mat_idx As Integer)
                MyBase.New("vtx_state")
                flags = New MstsDword("flags", 0)
                matrixIdx = New MstsUint("matrixIdx", matrix_idx)
                lightMatIdx = New MstsSint("lightMatidx", light_mat_idx)
                lightCfgIdx = New MstsUint("lightCfgidx", 0)
                lightFlags = New MstsDword("lightFlags", 2)
            End Sub 'New

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function 'OverridesHasContent

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadDword(flags)
                stream.ReadUint(matrixIdx)
                stream.ReadSint(lightMatIdx)
                stream.ReadUint(lightCfgIdx)
                stream.ReadDword(lightFlags)
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(flags)
                stream.WriteUint(matrixIdx)
                stream.WriteSint(lightMatIdx)
                stream.WriteUint(lightCfgIdx)
                stream.WriteDword(lightFlags)
            End Sub 'WriteContentToStream
        End Class

    End Class

    ''' <summary>
    ''' Named entries that each tie a shader, a texture, a z bias, a vtx state and two modes
    ''' together. Each primitive in a sub-object names one of them by position.
    ''' </summary>
    Public Class MstsPrimStates
        Inherits MstsParameter
        Public num As MstsUint
        Public prim_state As List(Of MstsPrimState)

        Public Sub New()
            MyBase.New("prim_states")
            num = New MstsUint("num", 0)
            prim_state = New List(Of MstsPrimState)
        End Sub

        ''' <summary>
        ''' Keyed on name alone. A name already present keeps its first values, whatever is passed
        ''' in now.
        ''' </summary>
        Public Sub Add(ByVal name As String, ByVal shader_idx As UInteger, ByVal texture_idx As UInteger, _
                       ByVal zbias As Single, ByVal vtx_state_idx As Integer, _
                       ByVal alpha_test_mode As UInteger, ByVal light_cfg_idx As Integer, _
                       ByVal z_buf_mode As UInteger)
            If IndexOf(name) = -1 Then
                prim_state.Add(New MstsPrimState(name, shader_idx, texture_idx, zbias, vtx_state_idx, alpha_test_mode, _
                                                 light_cfg_idx, z_buf_mode))
            End If
        End Sub 'Add

        ''' <summary>
        ''' Keeps its own counter alongside For Each, and returns the position of the first entry
        ''' whose Tag equals the name, or -1.
        ''' </summary>
        Public Function IndexOf(ByVal name As String) As Integer
            Dim SearchIndex As Integer = -1
            Dim testIndex As Integer = 0
            For Each p As MstsPrimState In prim_state
                If p.Tag = name Then
                    SearchIndex = testIndex
                    Exit For
                End If
                testIndex += 1
            Next
            IndexOf = SearchIndex
        End Function

        Public Overrides Function HasContent() As Boolean
            Return prim_state.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reading replaces the list, and each prim state takes its name from its token's Tag,
            ' so IndexOf works on prim states read from a file.
            prim_state = New List(Of MstsPrimState)
            stream.ReadUint(num)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "prim_state"
                        Dim ps As New MstsPrimState(t.Tag)
                        ps.ReadFromStream(t, stream)
                        Me.prim_state.Add(ps)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = Me.prim_state.Count
            stream.WriteUint(num)
            For Each p As MstsPrimState In Me.prim_state
                p.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' Eight values with tex_idxs nested between shaderIdx and zBias, in the same order for
        ''' reading and writing.
        ''' </summary>
        Public Class MstsPrimState
            Inherits MstsParameter
            Public flags As MstsDword
            Public shaderIdx As MstsUint
            Public tex_idxs As MstsTexIdxs
            Public zBias As MstsFloat
            Public vertStateIdx As MstsSint
            Public alphaTestMode As MstsUint
            Public lightCfgIdx As MstsUint
            Public zBufMode As MstsUint

            Public Sub New(ByVal tag As String)
                MyBase.New("prim_state", tag)
                flags = New MstsDword("flags", 0)
                shaderIdx = New MstsUint("matrixIdx", 0)
                tex_idxs = New MstsTexIdxs
                zBias = New MstsFloat("zBias", 0)
                vertStateIdx = New MstsSint("vertStateIdx", 0)
                alphaTestMode = New MstsUint("alphaTestMode", 0)
                lightCfgIdx = New MstsUint("lightCfgidx", 0)
                zBufMode = New MstsUint("zBufMode", 0)
            End Sub 'New

            ''' <summary>
            ''' light_cfg_idx arrives as an Integer from MstsPrimStates.Add and is stored as a
            ''' UInteger. AddMesh always passes 0.
            ''' </summary>
            Public Sub New(ByVal tag As String, ByVal shader_idx As UInteger, ByVal texture_idx As UInteger, _
                       ByVal z_Bias As Single, ByVal vtx_state_idx As Integer, _
                       ByVal alpha_test_mode As UInteger, ByVal light_cfg_idx As UInteger, _
                       ByVal z_buf_Mode As UInteger)
                MyBase.New("prim_state", tag)
                flags = New MstsDword("flags", 0)
                shaderIdx = New MstsUint("matrixIdx", shader_idx)
                tex_idxs = New MstsTexIdxs(texture_idx)
                zBias = New MstsFloat("zBias", z_Bias)
                vertStateIdx = New MstsSint("vertStateIdx", vtx_state_idx)
                alphaTestMode = New MstsUint("alphaTestMode", alpha_test_mode)
                lightCfgIdx = New MstsUint("lightCfgidx", light_cfg_idx)
                zBufMode = New MstsUint("zBufMode", z_buf_Mode)
            End Sub 'New

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function 'OverridesHasContent

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadDword(flags)
                stream.ReadUint(shaderIdx)
                ' tex_idxs is a nested element, so its token is peeked before its reader runs. The
                ' scalars on either side are read directly.
                Dim t As MstsToken = stream.PeekStart
                tex_idxs.ReadFromStream(t, stream)
                stream.ReadFloat(zBias)
                stream.ReadSint(vertStateIdx)
                stream.ReadUint(alphaTestMode)
                stream.ReadUint(lightCfgIdx)
                stream.ReadUint(zBufMode)
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(flags)
                stream.WriteUint(shaderIdx)
                tex_idxs.WriteToStream(stream, indent)
                stream.WriteFloat(zBias)
                stream.WriteSint(vertStateIdx)
                stream.WriteUint(alphaTestMode)
                stream.WriteUint(lightCfgIdx)
                stream.WriteUint(zBufMode)
            End Sub 'WriteContentToStream

            ''' <summary>
            ''' A count followed by texture positions, of which only one position is held.
            ''' </summary>
            Public Class MstsTexIdxs
                Inherits MstsParameter
                Public numTexIdxs As MstsUint
                Public texIdx As MstsUint

                Public Sub New()
                    MyBase.New("tex_idxs")
                    numTexIdxs = New MstsUint("numTexIdxs", 0)
                    texIdx = New MstsUint("texIdx", 0)
                End Sub 'New

                ''' <summary>
                ''' Used for building: numTexIdxs 1 and the given texture position. The
                ''' parameterless constructor gives 0 and 0 for reading.
                ''' </summary>
                Public Sub New(ByVal texture_idx As UInteger)
                    MyBase.New("tex_idxs")
                    numTexIdxs = New MstsUint("numTexIdxs", 1)
                    texIdx = New MstsUint("texIdx", texture_idx)
                End Sub 'New

                Public Overrides Function HasContent() As Boolean
                    Return False
                End Function 'OverridesHasContent

                ''' <summary>
                ''' texIdx is read only when present. Writing always emits both values, so an entry
                ''' read without one is written with texIdx 0.
                ''' </summary>
                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    stream.ReadUint(numTexIdxs)
                    If Not stream.IsAtEnd(Token) Then
                        stream.ReadUint(texIdx)
                    End If
                End Sub 'readcontentfromstream

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    stream.WriteUint(numTexIdxs)
                    stream.WriteUint(texIdx)
                End Sub 'WriteContentToStream
            End Class

        End Class

    End Class

    ''' <summary>
    ''' The container of lod controls. AddMesh adds at most one control per call and writes only
    ''' into the first.
    ''' </summary>
    Public Class MstsLodControls
        Inherits MstsParameter
        Public num As MstsUint
        Public lod_control As List(Of MstsLodControl)

        Public Sub New()
            MyBase.New("lod_controls")
            num = New MstsUint("num", 0)
            lod_control = New List(Of MstsLodControl)
        End Sub

        ''' <summary>
        ''' Appends a control with an empty header and no distance levels, and counts it in num.
        ''' </summary>
        Public Sub Add()
            lod_control.Add(New MstsLodControl)
            num.value += 1
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return lod_control.Count > 0
        End Function 'OverridesHasContent

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' num is read first and the list is then replaced. The written count is taken from the
            ' list.
            stream.ReadUint(num)
            lod_control = New List(Of MstsLodControl)
            Do Until stream.IsAtEnd(Token)
                Dim t As MstsToken = stream.PeekStart
                Select Case t.Name
                    Case "lod_control"
                        Dim lc As New MstsLodControl
                        lc.ReadFromStream(t, stream)
                        Me.lod_control.Add(lc)
                    Case Else : ParserUnexpectedChild(t, stream) : Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub 'readcontentfromstream

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            num.value = Me.lod_control.Count
            stream.WriteUint(num)
            For Each lc As MstsLodControl In Me.lod_control
                lc.WriteToStream(stream, indent)
            Next
        End Sub 'WriteContentToStream

        ''' <summary>
        ''' A distance_levels_header followed by a distance_levels element, in both directions.
        ''' </summary>
        Public Class MstsLodControl
            Inherits MstsParameter
            Public distance_levels_header As MstsDistanceLevelsHeader
            Public distance_levels As MstsDistanceLevels

            Public Sub New()
                MyBase.New("lod_control")
                distance_levels_header = New MstsDistanceLevelsHeader
                distance_levels = New MstsDistanceLevels
            End Sub 'New

            ''' <summary>
            ''' Delegates to distance_levels.Add, which ignores a distance it already holds.
            ''' </summary>
            Public Sub Add(ByVal lod_distance As Single)
                distance_levels.Add(lod_distance)
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function 'OverridesHasContent

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)

                Do Until stream.IsAtEnd(Token)
                    Dim t As MstsToken = stream.PeekStart
                    Select Case t.Name
                        Case "distance_levels_header" : distance_levels_header.ReadFromStream(t, stream)
                        Case "distance_levels" : distance_levels.ReadFromStream(t, stream)
                        Case Else : ParserUnexpectedChild(t, stream) : Return
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub 'readcontentfromstream

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                distance_levels_header.WriteToStream(stream, indent)
                distance_levels.WriteToStream(stream, indent)
            End Sub 'WriteContentToStream

#Region "distance levels"
            ''' <summary>
            ''' Distance levels keyed by their selection distance, with each key equal to the
            ''' distance stored in that level's dlevel_selection.
            ''' </summary>
            Public Class MstsDistanceLevels
                Inherits MstsParameter
                Public num As MstsUint
                ''' <summary>
                ''' Keyed on the exact Single distance. Add ignores a distance it already has, but a
                ''' repeated distance on read makes Dictionary.Add throw ArgumentException.
                ''' </summary>
                Public distance_level As Dictionary(Of Single, MstsDistanceLevel)

                Public Sub New()
                    MyBase.New("distance_levels")
                    num = New MstsUint("num", 0)
                    distance_level = New Dictionary(Of Single, MstsDistanceLevel)
                End Sub 'New

                Public Sub Add(ByVal distance As Single)
                    ' Exact Single keys, so 100 and 100.5 become two levels while a second 100 is
                    ' ignored.
                    If Exists(distance) = False Then
                        distance_level.Add(distance, New MstsDistanceLevel(distance))
                    End If
                End Sub

                Public Function Exists(ByVal distance As Single) As Boolean
                    Return distance_level.ContainsKey(distance)
                End Function

                Public Overrides Function HasContent() As Boolean
                    Return True
                End Function 'OverridesHasContent

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    ' Reading replaces the dictionary, and each level is keyed on the distance
                    ' read from its own dlevel_selection.
                    distance_level = New Dictionary(Of Single, MstsDistanceLevel)
                    stream.ReadUint(num)
                    Do Until stream.IsAtEnd(Token)
                        Dim t As MstsToken = stream.PeekStart
                        Select Case t.Name
                            Case "distance_level"
                                Dim dl As New MstsDistanceLevel
                                dl.ReadFromStream(t, stream)
                                distance_level.Add(dl.distance_level_header.dlevel_selection.distance.value, dl)
                            Case Else : ParserUnexpectedChild(t, stream) : Return
                        End Select
                        stream.SkipWhiteSpace()
                    Loop
                End Sub 'readcontentfromstream

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    ' The count is taken from the dictionary at write time. The num field is not
                    ' updated.
                    stream.WriteUint(New MstsUint("num", distance_level.Count))
                    ' Levels are written by enumerating the dictionary's values. num itself is not
                    ' consulted.
                    For Each d As MstsDistanceLevel In distance_level.Values
                        d.WriteToStream(stream, indent)
                    Next
                End Sub 'WriteContentToStream
            End Class

            ''' <summary>
            ''' Holds dLevBias alone. It stays 0 for built shapes and passes through a read and
            ''' write otherwise.
            ''' </summary>
            Public Class MstsDistanceLevelsHeader
                Inherits MstsParameter
                Public dLevBias As MstsUint

                Public Sub New()
                    MyBase.New("distance_levels_header")
                    dLevBias = New MstsUint("dLevBias", 0)
                End Sub 'New

                Public Overrides Function HasContent() As Boolean
                    Return False
                End Function 'OverridesHasContent

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    stream.ReadUint(dLevBias)
                End Sub 'readcontentfromstream

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    stream.WriteUint(dLevBias)
                End Sub 'WriteContentToStream
            End Class

            ''' <summary>
            ''' A distance_level_header followed by sub_objects. AddMesh puts every sub-object of
            ''' lods sharing one distance into the same level.
            ''' </summary>
            Public Class MstsDistanceLevel
                Inherits MstsParameter
                Public distance_level_header As MstsDistanceLevelHeader
                Public sub_objects As MstsSubObjects

                Public Sub New()
                    MyBase.New("distance_level")
                    ' Used for reading. Distance 0 is replaced when dlevel_selection is read, and
                    ' MstsDistanceLevels keys the level on the value read.
                    distance_level_header = New MstsDistanceLevelHeader(0)
                    sub_objects = New MstsSubObjects
                End Sub 'New

                Public Sub New(ByVal distance As Single)
                    MyBase.New("distance_level")
                    distance_level_header = New MstsDistanceLevelHeader(distance)
                    sub_objects = New MstsSubObjects
                End Sub 'New

                Public Overrides Function HasContent() As Boolean
                    Return True
                End Function 'OverridesHasContent

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)

                    Do Until stream.IsAtEnd(Token)
                        Dim t As MstsToken = stream.PeekStart
                        Select Case t.Name
                            Case "distance_level_header" : distance_level_header.ReadFromStream(t, stream)
                            Case "sub_objects" : sub_objects.ReadFromStream(t, stream)
                            Case Else : ParserUnexpectedChild(t, stream) : Return
                        End Select
                        stream.SkipWhiteSpace()
                    Loop
                End Sub 'readcontentfromstream

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    distance_level_header.WriteToStream(stream, indent)
                    sub_objects.WriteToStream(stream, indent)
                End Sub 'WriteContentToStream

                ''' <summary>
                ''' Holds the level's selection distance and its matrix hierarchy, read in any order
                ''' and written selection first.
                ''' </summary>
                Public Class MstsDistanceLevelHeader
                    Inherits MstsParameter
                    Public dlevel_selection As MstsDlevelSelection
                    Public hierarchy As MstsHierarchy

                    Public Sub New(ByVal distance As Single)
                        MyBase.New("distance_level_header")
                        dlevel_selection = New MstsDlevelSelection(distance)
                        hierarchy = New MstsHierarchy
                    End Sub 'New

                    Public Overrides Function HasContent() As Boolean
                        Return True
                    End Function 'OverridesHasContent

                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                        Do Until stream.IsAtEnd(Token)
                            Dim t As MstsToken = stream.PeekStart
                            Select Case t.Name
                                Case "dlevel_selection" : dlevel_selection.ReadFromStream(t, stream)
                                Case "hierarchy" : hierarchy.ReadFromStream(t, stream)
                                Case Else : ParserUnexpectedChild(t, stream) : Return
                            End Select
                            stream.SkipWhiteSpace()
                        Loop
                    End Sub 'readcontentfromstream

                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                        dlevel_selection.WriteToStream(stream, indent)
                        hierarchy.WriteToStream(stream, indent)
                    End Sub 'WriteContentToStream

                    ''' <summary>
                    ''' A single float distance, which also serves as this level's key in
                    ''' MstsDistanceLevels.
                    ''' </summary>
                    Public Class MstsDlevelSelection
                        Inherits MstsParameter
                        Public distance As MstsFloat

                        Public Sub New(ByVal lod_distance As Single)
                            MyBase.New("dlevel_selection")
                            distance = New MstsFloat("distance", lod_distance)
                        End Sub 'New

                        Public Overrides Function HasContent() As Boolean
                            Return False
                        End Function 'OverridesHasContent

                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            stream.ReadFloat(distance)
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            stream.WriteFloat(distance)
                        End Sub 'WriteContentToStream
                    End Class

                    ''' <summary>
                    ''' A count followed by one signed parent position per matrix, with -1 where no
                    ''' parent was found when the matrix was added.
                    ''' </summary>
                    Public Class MstsHierarchy
                        Inherits MstsParameter
                        Public num As MstsUint
                        Public hierarchy As New List(Of MstsSint)

                        Public Sub New()
                            MyBase.New("hierarchy")
                            num = New MstsUint
                        End Sub 'New

                        'transfer from list of matrix nodes
                        Public Sub Update(ByVal nodes As List(Of Integer))
                            ' Replaces all entries with the given parent indices, one per matrix,
                            ' and num follows the list length.
                            num.value = nodes.Count
                            hierarchy.Clear()
                            For Each node As Integer In nodes
                                hierarchy.Add(New MstsSint("node", node))
                            Next
                        End Sub 'Update

                        Public Overrides Function HasContent() As Boolean
                            Return False
                        End Function 'OverridesHasContent

                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            ' Reading appends to hierarchy without clearing it and reads signed
                            ' values until the end token, whatever num says.
                            stream.ReadUint(num)
                            Do Until stream.IsAtEnd(Token)
                                Dim n As New MstsSint("node", 0)
                                stream.ReadSint(n)
                                hierarchy.Add(n)
                            Loop
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            stream.WriteUint(num)
                            For Each node As MstsSint In hierarchy
                                stream.WriteSint(node)
                            Next
                        End Sub 'WriteContentToStream
                    End Class

                End Class

                ''' <summary>
                ''' Sub-objects of one distance level, keyed by their sub_object_id. num is kept by
                ''' Add and by reading rather than recounted on write.
                ''' </summary>
                Public Class MstsSubObjects
                    Inherits MstsParameter
                    Public num As MstsUint
                    ''' <summary>
                    ''' Keyed by Byte, so ids must fit in 0 to 255. On read, a repeated
                    ''' sub_object_id makes Dictionary.Add throw ArgumentException.
                    ''' </summary>
                    Public sub_object As Dictionary(Of Byte, MstsSubObject)

                    Public Sub New()
                        MyBase.New("sub_objects")
                        num = New MstsUint("num", 0)
                        sub_object = New Dictionary(Of Byte, MstsSubObject)
                    End Sub 'New

                    Public Sub Add(ByVal subobjectid As Byte, ByVal sort_vol_idx As Integer, ByVal vol_idx As Integer)
                        If Exists(subobjectid) = False Then
                            ' Example: Add(3, 4, 5) creates sub-object 3 with sortVolIdx 4 and
                            ' volIdx 5. A later Add(3, 7, 8) changes nothing, so the first indices
                            ' stay.
                            sub_object.Add(subobjectid, New MstsSubObject(subobjectid, sort_vol_idx, vol_idx))
                            num.value += 1
                        End If
                    End Sub

                    ''' <summary>
                    ''' The value is rounded and converted to the Byte key. Values outside 0 to 255
                    ''' fail that conversion.
                    ''' </summary>
                    Public Function Exists(ByVal distance As Single) As Boolean
                        ' Math.Round rounds halves to even, so Exists(2.5) looks up key 2 and
                        ' Exists(2.6) looks up key 3.
                        Return sub_object.ContainsKey(Math.Round(distance))
                    End Function

                    Public Overrides Function HasContent() As Boolean
                        ' Tests num rather than the dictionary, so a count read from a file
                        ' decides the result after a read.
                        Return num.value > 0
                    End Function 'OverridesHasContent

                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                        sub_object = New Dictionary(Of Byte, MstsSubObject)
                        stream.ReadUint(num)
                        Do Until stream.IsAtEnd(Token)
                            Dim t As MstsToken = stream.PeekStart
                            Select Case t.Name
                                Case "sub_object"
                                    Dim o As New MstsSubObject
                                    o.ReadFromStream(t, stream)
                                    sub_object.Add(o.sub_object_header.sub_object_id.value, o)
                                Case Else : ParserUnexpectedChild(t, stream) : Return
                            End Select
                            stream.SkipWhiteSpace()
                        Loop
                    End Sub 'readcontentfromstream

                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                        ' num is written as stored: Add increments it, and reading takes it from
                        ' the file.
                        stream.WriteUint(num)
                        For Each o As MstsSubObject In sub_object.Values
                            o.WriteToStream(stream, indent)
                        Next
                    End Sub 'WriteContentToStream

                    ''' <summary>
                    ''' One sub-object: header, vertices, vertex sets and primitives, written in
                    ''' that order. SortVertices ties the vertices, vertex sets and trilist indices
                    ''' together once building is done.
                    ''' </summary>
                    Public Class MstsSubObject
                        Inherits MstsParameter
                        Public sub_object_header As MstsSubObjectHeader
                        Public vertices As MstsVertices
                        Public vertex_sets As MstsVertexSets
                        Public primitives As MstsPrimitives

                        Public Sub New()
                            MyBase.New("sub_object")
                            ' Used for reading. The header's id and volume indices start at 0 and
                            ' are replaced by its reader.
                            sub_object_header = New MstsSubObjectHeader(0, 0, 0)
                            vertices = New MstsVertices
                            vertex_sets = New MstsVertexSets
                            primitives = New MstsPrimitives
                        End Sub 'New

                        Public Sub New(ByVal subobjectid As UInteger, ByVal sort_vol_idx As Integer, ByVal vol_idx As Integer)
                            MyBase.New("sub_object")
                            sub_object_header = New MstsSubObjectHeader(subobjectid, sort_vol_idx, vol_idx)
                            vertices = New MstsVertices
                            vertex_sets = New MstsVertexSets
                            primitives = New MstsPrimitives
                        End Sub 'New
                        'have to sort the existing vertices, so that they are sorted in vtx state order
                        Public Sub SortVertices()
                            'first replace the vertices in vtx state idx order
                            'note that multiple vertices can have the same vtx state idx
                            'record the original idxs
                            Dim idx, u As Integer
                            ' originalIdx records each vertex's position before sorting. The remap
                            ' below uses it to turn every trilist index from an old position into
                            ' the new one.
                            For idx = 0 To Me.vertices.vertex.Count - 1
                                Me.vertices.vertex(idx).originalIdx = idx
                            Next

                            'sort by bubble sort
                            For idx = 0 To Me.vertices.vertex.Count - 1
                                ' This is a swap-and-restart sort. After a swap, u is set back to
                                ' idx and Next moves it to idx+1, so the scan for slot idx starts
                                ' again. When the inner loop ends, slot idx holds the smallest
                                ' vtxStateIdx of the remaining vertices. Vertices with equal
                                ' states do not keep their original order, and the remap below
                                ' accounts for that.
                                For u = idx To Me.vertices.vertex.Count - 1
                                    ' The comparison uses the build-time vtxStateIdx. Vertices
                                    ' read from a file all hold 0 there, so sorting them makes no
                                    ' swaps and leaves them in order.
                                    If Me.vertices.vertex(idx).vtxStateIdx > Me.vertices.vertex(u).vtxStateIdx Then
                                        'swap
                                        Dim v As MstsVertex = Me.vertices.vertex(idx)
                                        ' The swap moves whole MstsVertex references, so each
                                        ' vertex keeps its originalIdx and its data as it changes
                                        ' position.
                                        Me.vertices.vertex(idx) = Me.vertices.vertex(u)
                                        Me.vertices.vertex(u) = v
                                        'restart the bubble
                                        u = idx
                                    End If
                                Next
                            Next
                            'now change the primitive idxs
                            For idx = 0 To Me.primitives.prim_item.Count - 1
                                ' Each trilist index is replaced by the new position of the vertex
                                ' that held it before, so triangles still point at the same vertex
                                ' data. Example: vertices [A with state 1, B with state 0] become
                                ' [B, A], and an index of 0 (A's old slot) becomes 1.
                                For u = 0 To Me.primitives.prim_item.Values(idx).indexed_trilist.vertex_idxs.idxs.Count - 1
                                    'has to be hacked, can have multiple vertices with the same original idx
                                    Dim oldIdxVal As UInt32 = Me.primitives.prim_item.Values(idx).indexed_trilist.vertex_idxs.idxs.Item(u).value
                                    Dim newIdxVal As UInt32 = 0 'default 
                                    Dim found As Boolean = False

                                    For j As Integer = 0 To Me.vertices.vertex.Count - 1
                                        ' Each originalIdx was set once to a distinct position by
                                        ' the first loop, so at most one vertex matches and the
                                        ' first match is the only one.
                                        If Me.vertices.vertex(j).originalIdx = oldIdxVal Then
                                            newIdxVal = j
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                    ' An index that matches no originalIdx is reported and written
                                    ' back as 0.
                                    If (found = False) Then
                                        MsgBox("SortVertices: orphan vertex")
                                    End If
                                    ' The value is rewritten in place on the MstsUint already in
                                    ' the trilist, so the list keeps its length and triangle order
                                    ' and only the indices change.
                                    Me.primitives.prim_item.Values(idx).indexed_trilist.vertex_idxs.idxs.Item(u).value = newIdxVal
                                Next
                            Next
                            'record the vtx state changes
                            Me.vertex_sets.Clear()
                            ' vtxStateIdx is set from a UInteger when vertices are built, so it is
                            ' never negative here. The first vertex therefore always opens a set.
                            Dim currentVtxState As Long = -2 'cant use -1
                            ' currentIdx counts the vertex sets added so far, so the set being
                            ' extended is always currentIdx - 1.
                            Dim currentIdx As Long = 0
                            ' Vertices are now sorted, so each vtx state forms a single run and
                            ' gets exactly one vertex set. Example: states [0, 0, 1] give the set
                            ' (state 0, start 0, 2 vertices) and the set (state 1, start 2, 1
                            ' vertex).
                            For i As Integer = 0 To Me.vertices.vertex.Count - 1
                                If Me.vertices.vertex(i).vtxStateIdx <> currentVtxState Then
                                    ' Add takes the new set's start from the numIdx of the sets
                                    ' already present. That is why each set is incremented
                                    ' immediately and must be fully counted before the next one is
                                    ' added.
                                    Me.vertex_sets.Add(Me.vertices.vertex(i).vtxStateIdx)
                                    Me.vertex_sets.vertex_set(currentIdx).Increment()
                                    currentVtxState = Me.vertices.vertex(i).vtxStateIdx
                                    currentIdx += 1
                                Else
                                    ' This vertex has the same state as the one before it, so the
                                    ' open run's set grows by one.
                                    Me.vertex_sets.vertex_set(currentIdx - 1).Increment()
                                End If
                            Next

                        End Sub 'SortVertices

                        Public Overrides Function HasContent() As Boolean
                            Return True
                        End Function 'OverridesHasContent

                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)

                            Do Until stream.IsAtEnd(Token)
                                Dim t As MstsToken = stream.PeekStart
                                Select Case t.Name
                                    Case "sub_object_header" : sub_object_header.ReadFromStream(t, stream)
                                    Case "vertices" : vertices.ReadFromStream(t, stream)
                                    Case "vertex_sets" : vertex_sets.ReadFromStream(t, stream)
                                    Case "primitives" : primitives.ReadFromStream(t, stream)
                                    Case Else : ParserUnexpectedChild(t, stream) : Return
                                End Select
                                stream.SkipWhiteSpace()
                            Loop
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            sub_object_header.WriteToStream(stream, indent)
                            vertices.WriteToStream(stream, indent)
                            vertex_sets.WriteToStream(stream, indent)
                            primitives.WriteToStream(stream, indent)
                        End Sub 'WriteContentToStream
                    End Class

#Region " SubObjectHeader "

                    ''' <summary>
                    ''' Five scalars, three nested blocks and the id. The constructor fixes the two
                    ''' vertex format flags and takes the id and both volume positions from its
                    ''' caller.
                    ''' </summary>
                    Public Class MstsSubObjectHeader
                        Inherits MstsParameter
                        Public flags As MstsDword
                        Public sortVolIdx As MstsSint
                        Public volIdx As MstsSint
                        Public srcVtxFmtFlags As MstsDword
                        Public dstVtxFmtFlags As MstsDword
                        Public geometry_info As MstsGeometryInfo
                        Public subobject_shaders As MstsSubobjectShaders
                        Public subobject_light_cfgs As MstsSubobjectLightCfgs
                        Public sub_object_id As MstsUint

                        Public Sub New(ByVal subobjectid As UInteger, ByVal sort_vol_idx As Integer, ByVal vol_idx As Integer)
                            MyBase.New("sub_object_header")
                            flags = New MstsDword("flags", 0)
                            sortVolIdx = New MstsSint("sortVolIdx", sort_vol_idx)
                            volIdx = New MstsSint("volIdx", vol_idx)
                            srcVtxFmtFlags = New MstsDword("srcVtxFmtFlags", 466)
                            dstVtxFmtFlags = New MstsDword("dstVtxFmtFlags", 452)
                            geometry_info = New MstsGeometryInfo
                            subobject_shaders = New MstsSubobjectShaders
                            subobject_light_cfgs = New MstsSubobjectLightCfgs
                            ' sub_object_id is written last, and it is the value MstsSubObjects
                            ' uses as the dictionary key when reading.
                            sub_object_id = New MstsUint("sub_object_id", subobjectid)
                        End Sub 'New

                        Public Overrides Function HasContent() As Boolean
                            Return True
                        End Function 'OverridesHasContent

                        ''' <summary>
                        ''' The layout is positional: five scalars, three nested blocks and then the
                        ''' id. WriteContentToStream emits them in the same order.
                        ''' </summary>
                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            stream.ReadDword(flags)
                            stream.ReadSint(sortVolIdx)
                            stream.ReadSint(volIdx)
                            stream.ReadDword(srcVtxFmtFlags)
                            stream.ReadDword(dstVtxFmtFlags)
                            ' Each of the three nested blocks is peeked and read as a child, in
                            ' fixed order, between the scalars and the final id.
                            Dim t As MstsToken = stream.PeekStart
                            geometry_info.ReadFromStream(t, stream)
                            t = stream.PeekStart
                            subobject_shaders.ReadFromStream(t, stream)
                            t = stream.PeekStart
                            subobject_light_cfgs.ReadFromStream(t, stream)
                            stream.ReadUint(sub_object_id)
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            stream.WriteDword(flags)
                            stream.WriteSint(sortVolIdx)
                            stream.WriteSint(volIdx)
                            stream.WriteDword(srcVtxFmtFlags)
                            stream.WriteDword(dstVtxFmtFlags)
                            geometry_info.WriteToStream(stream, indent)
                            subobject_shaders.WriteToStream(stream, indent)
                            subobject_light_cfgs.WriteToStream(stream, indent)
                            stream.WriteUint(sub_object_id)

                        End Sub 'WriteContentToStream

                        ''' <summary>
                        ''' Ten counts followed by geometry_nodes and geometry_node_map. AddMesh
                        ''' sets faceNormals, txLightCmds, trilistIdxs and trilists, and leaves the
                        ''' other six at 0.
                        ''' </summary>
                        Public Class MstsGeometryInfo
                            Inherits MstsParameter
                            Public faceNormals As MstsUint
                            Public txLightCmds As MstsUint
                            Public nodeXTxLightCmds As MstsUint
                            Public trilistIdxs As MstsUint
                            Public lineListIdxs As MstsUint
                            Public nodeXTrilistIdxs As MstsUint
                            Public trilists As MstsUint
                            Public lineLists As MstsUint
                            Public ptLists As MstsUint
                            Public nodeXTrilists As MstsUint
                            Public geometry_nodes As MstsGeometryNodes
                            Public geometry_node_map As MstsGeometryNodeMap

                            Public Sub New()
                                MyBase.New("geometry_info")
                                faceNormals = New MstsUint("faceNormals", 0)
                                txLightCmds = New MstsUint("txLightCmds", 0)
                                nodeXTxLightCmds = New MstsUint("txLightCmds", 0)
                                trilistIdxs = New MstsUint("trilistIdxs", 0)
                                lineListIdxs = New MstsUint("lineListIdxs", 0)
                                nodeXTrilistIdxs = New MstsUint("nodeXTrilistIdxs", 0)
                                trilists = New MstsUint("trilists", 0)
                                lineLists = New MstsUint("lineLists", 0)
                                ptLists = New MstsUint("ptLists", 0)
                                nodeXTrilists = New MstsUint("nodeXTrilists", 0)
                                geometry_nodes = New MstsGeometryNodes
                                geometry_node_map = New MstsGeometryNodeMap
                            End Sub 'New

                            Public Overrides Function HasContent() As Boolean
                                Return True
                            End Function 'OverridesHasContent

                            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                ' The ten counts are read in the fixed order they are written,
                                ' before the two nested blocks.
                                stream.ReadUint(faceNormals)
                                stream.ReadUint(txLightCmds)
                                stream.ReadUint(nodeXTxLightCmds)
                                stream.ReadUint(trilistIdxs)
                                stream.ReadUint(lineListIdxs)
                                stream.ReadUint(nodeXTrilistIdxs)
                                stream.ReadUint(trilists)
                                stream.ReadUint(lineLists)
                                stream.ReadUint(ptLists)
                                stream.ReadUint(nodeXTrilists)

                                Dim t As MstsToken = stream.PeekStart
                                geometry_nodes.ReadFromStream(t, stream)
                                t = stream.PeekStart
                                geometry_node_map.ReadFromStream(t, stream)
                            End Sub 'readcontentfromstream

                            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                stream.WriteUint(faceNormals)
                                stream.WriteUint(txLightCmds)
                                stream.WriteUint(nodeXTxLightCmds)
                                stream.WriteUint(trilistIdxs)
                                stream.WriteUint(lineListIdxs)
                                stream.WriteUint(nodeXTrilistIdxs)
                                stream.WriteUint(trilists)
                                stream.WriteUint(lineLists)
                                stream.WriteUint(ptLists)
                                stream.WriteUint(nodeXTrilists)
                                geometry_nodes.WriteToStream(stream, indent)
                                geometry_node_map.WriteToStream(stream, indent)
                            End Sub 'WriteContentToStream

                            ''' <summary>
                            ''' The geometry nodes of one sub-object. AddMesh gives each built
                            ''' sub-object one node with primStateIdx 0 and then fills its
                            ''' cullable_prims counts.
                            ''' </summary>
                            Public Class MstsGeometryNodes
                                Inherits MstsParameter
                                Public num As MstsUint
                                Public geometry_node As List(Of MstsGeometryNode)

                                Public Sub New()
                                    MyBase.New("geometry_nodes")
                                    num = New MstsUint("num", 0)
                                    geometry_node = New List(Of MstsGeometryNode)
                                End Sub 'New

                                ''' <summary>
                                ''' Ignores a primStateIdx that is already present, so AddMesh's
                                ''' repeated Add(0) leaves one node. primStateIdx is not written to
                                ''' the file, and nodes read back all have 0 in it.
                                ''' </summary>
                                Public Sub Add(ByVal primStateIdx As UInteger)
                                    Dim c As Integer = geometry_node.Count
                                    If IndexOf(primStateIdx) = -1 Then
                                        geometry_node.Add(New MstsGeometryNode(primStateIdx))
                                        num.value += 1
                                    End If
                                End Sub

                                ''' <summary>
                                ''' Returns the first position whose primStateIdx matches, or -1. It
                                ''' is typed as Long internally and returned as an Object, since no
                                ''' return type is declared.
                                ''' </summary>
                                Public Function IndexOf(ByVal primStateIdx As UInteger)
                                    Dim SearchIndex As Long = -1
                                    For i As Integer = 0 To geometry_node.Count - 1
                                        If geometry_node.Item(i).primStateIdx = primStateIdx Then
                                            SearchIndex = i
                                            Exit For
                                        End If
                                    Next
                                    Return SearchIndex
                                End Function

                                Public Overrides Function HasContent() As Boolean
                                    ' Tests num, which Add increments and reading takes from the
                                    ' file. The writer recounts it from the list.
                                    Return num.value > 0
                                End Function 'OverridesHasContent

                                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                    geometry_node = New List(Of MstsGeometryNode)
                                    stream.ReadUint(num)
                                    Do Until stream.IsAtEnd(Token)
                                        Dim t As MstsToken = stream.PeekStart
                                        Select Case t.Name
                                            Case "geometry_node"
                                                Dim gn As New MstsGeometryNode(0)
                                                gn.ReadFromStream(t, stream)
                                                Me.geometry_node.Add(gn)
                                            Case Else : ParserUnexpectedChild(t, stream) : Return
                                        End Select
                                        stream.SkipWhiteSpace()
                                    Loop
                                End Sub 'readcontentfromstream

                                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                    Me.num.value = Me.geometry_node.Count
                                    stream.WriteUint(num)
                                    For Each gn As MstsGeometryNode In Me.geometry_node
                                        gn.WriteToStream(stream, indent)
                                    Next
                                End Sub 'WriteContentToStream

                                ''' <summary>
                                ''' Five counts and a cullable_prims block. primStateIdx is kept in
                                ''' memory only, for matching in Add.
                                ''' </summary>
                                Public Class MstsGeometryNode
                                    Inherits MstsParameter
                                    Public primStateIdx As UInteger
                                    Public txLightCmds As MstsUint
                                    Public nodeXTxLightCmds As MstsUint
                                    Public triLists As MstsUint
                                    Public lineLists As MstsUint
                                    Public ptLists As MstsUint
                                    Public cullable_prims As MstsCullablePrims

                                    Public Sub New(ByVal aPrimStateIdx As UInteger)
                                        MyBase.New("geometry_node")
                                        primStateIdx = aPrimStateIdx
                                        ' txLightCmds starts at 1 rather than 0, while the other
                                        ' counts start at 0.
                                        txLightCmds = New MstsUint("txLightCmds", 1)
                                        nodeXTxLightCmds = New MstsUint("nodeXTxLightCmds", 0)
                                        triLists = New MstsUint("triLists", 0)
                                        lineLists = New MstsUint("lineLists", 0)
                                        ptLists = New MstsUint("ptLists", 0)
                                        cullable_prims = New MstsCullablePrims
                                    End Sub 'New

                                    ''' <summary>
                                    ''' Raises txLightCmds by one. From the constructor's 1, two
                                    ''' calls give 3.
                                    ''' </summary>
                                    Public Sub Increment()
                                        txLightCmds.value += 1
                                    End Sub

                                    Public Overrides Function HasContent() As Boolean
                                        Return True
                                    End Function 'OverridesHasContent

                                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                        stream.ReadUint(txLightCmds)
                                        stream.ReadUint(nodeXTxLightCmds)
                                        stream.ReadUint(triLists)
                                        stream.ReadUint(lineLists)
                                        stream.ReadUint(ptLists)
                                        Dim t As MstsToken = stream.PeekStart
                                        cullable_prims.ReadFromStream(t, stream)
                                    End Sub 'readcontentfromstream

                                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                        stream.WriteUint(txLightCmds)
                                        stream.WriteUint(nodeXTxLightCmds)
                                        stream.WriteUint(triLists)
                                        stream.WriteUint(lineLists)
                                        stream.WriteUint(ptLists)
                                        cullable_prims.WriteToStream(stream, indent)
                                    End Sub 'WriteContentToStream

                                    ''' <summary>
                                    ''' Three counts written as numPrims, numFlatSections and
                                    ''' numPrimIdxs. AddMesh sets all three from the sub-object's
                                    ''' primitives.
                                    ''' </summary>
                                    Public Class MstsCullablePrims
                                        Inherits MstsParameter
                                        Public primStateList As List(Of UInteger)
                                        Public numPrims As MstsUint
                                        Public numFlatSections As MstsUint
                                        Public numPrimIdxs As MstsUint

                                        Public Sub New()
                                            MyBase.New("cullable_prims")
                                            numPrims = New MstsUint("numPrims", 1)
                                            numFlatSections = New MstsUint("numFlatSections", 0)
                                            numPrimIdxs = New MstsUint("numPrimIdxs", 0)
                                            primStateList = New List(Of UInteger)
                                        End Sub 'New

                                        Public Overrides Function HasContent() As Boolean
                                            Return False
                                        End Function 'OverridesHasContent

                                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                            stream.ReadUint(numPrims)
                                            stream.ReadUint(numFlatSections)
                                            stream.ReadUint(numPrimIdxs)
                                        End Sub 'readcontentfromstream

                                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                            stream.WriteUint(numPrims)
                                            stream.WriteUint(numFlatSections)
                                            stream.WriteUint(numPrimIdxs)
                                        End Sub 'WriteContentToStream
                                    End Class

                                End Class
                            End Class

                            Public Class MstsGeometryNodeMap
                                Inherits MstsParameter
                                Public numEntries As MstsUint
                                Public nodes As List(Of MstsSint)
                                ''' <summary>
                                ''' The matrix positions one sub-object uses, gathered during the
                                ''' build. This list is neither read nor written, and Update turns
                                ''' it into nodes.
                                ''' </summary>
                                Public matrixList As List(Of UInteger)

                                Public Sub New()
                                    MyBase.New("geometry_node_map")
                                    numEntries = New MstsUint("numEntries", 0)
                                    nodes = New List(Of MstsSint)
                                    matrixList = New List(Of UInteger)
                                End Sub 'New

                                ''' <summary>
                                ''' Replaces nodes with num entries of -1 and sets numEntries to
                                ''' num. A num of 0 leaves the list empty. This must run before
                                ''' Update, which indexes into this list.
                                ''' </summary>
                                Public Sub Initialise(ByVal num As UInteger)
                                    nodes = New List(Of MstsSint)
                                    For i As Integer = 1 To num
                                        nodes.Add(New MstsSint("idx", -1))
                                    Next
                                    numEntries.value = num
                                End Sub

                                ''' <summary>
                                ''' Marks every matrix in matrixList with 0. Each index must be
                                ''' below the count given to Initialise, or the list indexer throws
                                ''' ArgumentOutOfRangeException. Example: Initialise(3) with
                                ''' matrixList [1] gives -1, 0, -1.
                                ''' </summary>
                                Public Sub Update()
                                    For i As Integer = 0 To matrixList.Count - 1
                                        nodes(matrixList.Item(i)).value = 0
                                    Next
                                End Sub

                                ''' <summary>
                                ''' AddMesh passes a matrix index here. Each index is kept once.
                                ''' </summary>
                                Public Sub Add(ByVal vtxStateIdx As UInteger)
                                    If matrixList.IndexOf(vtxStateIdx) = -1 Then
                                        matrixList.Add(vtxStateIdx)
                                    End If
                                End Sub

                                Public Overrides Function HasContent() As Boolean
                                    Return False
                                End Function 'OverridesHasContent

                                ''' <summary>
                                ''' Reading appends to nodes and leaves matrixList empty.
                                ''' </summary>
                                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                    ' Reading appends to nodes without clearing them, and reads
                                    ' signed values until the end token regardless of numEntries.
                                    stream.ReadUint(numEntries)
                                    Do Until stream.IsAtEnd(Token)
                                        Dim v As New MstsSint("node", 0)
                                        stream.ReadSint(v)
                                        nodes.Add(v)
                                    Loop
                                End Sub 'readcontentfromstream

                                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                    stream.WriteUint(numEntries)
                                    For Each n As MstsSint In nodes
                                        stream.WriteSint(n)
                                    Next
                                End Sub 'WriteContentToStream
                            End Class

                        End Class

                        ''' <summary>
                        ''' The shader positions used by one sub-object, with numEntries written
                        ''' ahead of them.
                        ''' </summary>
                        Public Class MstsSubobjectShaders
                            Inherits MstsParameter
                            Public numEntries As MstsUint
                            Public shaderIdxs As List(Of MstsUint)

                            Public Sub New()
                                MyBase.New("subobject_shaders")
                                numEntries = New MstsUint("numEntries", 0)
                                shaderIdxs = New List(Of MstsUint)
                            End Sub 'New

                            ''' <summary>
                            ''' Keeps each shader index once per sub-object, with numEntries moving
                            ''' in step with the list.
                            ''' </summary>
                            Public Sub Add(ByVal shader_idx As UInteger)
                                If IndexOf(shader_idx) = -1 Then
                                    shaderIdxs.Add(New MstsUint("idx", shader_idx))
                                    numEntries.value += 1
                                End If
                            End Sub

                            ''' <summary>
                            ''' Returns the first position holding the shader index, or -1.
                            ''' </summary>
                            Public Function IndexOf(ByVal shader_idx As UInteger) As Integer
                                Dim SearchIndex As Integer = -1
                                For i As Integer = 0 To shaderIdxs.Count - 1
                                    If shaderIdxs.Item(i).value = shader_idx Then
                                        SearchIndex = i
                                        Exit For
                                    End If
                                Next
                                IndexOf = SearchIndex
                            End Function

                            Public Overrides Function HasContent() As Boolean
                                Return False
                            End Function 'OverridesHasContent

                            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                ' Reading appends to shaderIdxs and takes numEntries from the file
                                ' rather than from the list.
                                stream.ReadUint(numEntries)
                                Do Until stream.IsAtEnd(Token)
                                    Dim i As New MstsUint("idx", 0)
                                    stream.ReadUint(i)
                                    Me.shaderIdxs.Add(i)
                                Loop
                            End Sub 'readcontentfromstream

                            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                stream.WriteUint(numEntries)
                                For Each i As MstsUint In shaderIdxs
                                    stream.WriteUint(i)
                                Next
                            End Sub 'WriteContentToStream
                        End Class

                        ''' <summary>
                        ''' Defaults to one entry of 0 with numEntries 1. AddMesh never changes it,
                        ''' so every sub-object it builds lists light config 0.
                        ''' </summary>
                        Public Class MstsSubobjectLightCfgs
                            Inherits MstsParameter
                            Public numEntries As MstsUint
                            Public lightCfgIdxs As List(Of MstsUint)

                            Public Sub New()
                                MyBase.New("subobject_light_cfgs")
                                numEntries = New MstsUint("numEntries", 1)
                                lightCfgIdxs = New List(Of MstsUint)
                                lightCfgIdxs.Add(New MstsUint("idx", 0))
                            End Sub 'New

                            Public Overrides Function HasContent() As Boolean
                                Return False
                            End Function 'OverridesHasContent

                            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                ' Reading replaces the default entry with the file's values.
                                lightCfgIdxs = New List(Of MstsUint)
                                stream.ReadUint(numEntries)
                                Do Until stream.IsAtEnd(Token)
                                    Dim i As New MstsUint("idx", 0)
                                    stream.ReadUint(i)
                                    Me.lightCfgIdxs.Add(i)
                                Loop
                            End Sub 'readcontentfromstream

                            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                stream.WriteUint(numEntries)
                                For Each i As MstsUint In Me.lightCfgIdxs
                                    stream.WriteUint(i)
                                Next
                            End Sub 'WriteContentToStream
                        End Class

                    End Class

#End Region

                    ''' <summary>
                    ''' The vertices of one sub-object, each combining positions into the shared
                    ''' points, normals and uv points tables.
                    ''' </summary>
                    Public Class MstsVertices
                        Inherits MstsParameter
                        Public num As MstsUint
                        Public vertex As List(Of MstsVertex)

                        Public Sub New()
                            MyBase.New("vertices")
                            num = New MstsUint("numVerts", 0)
                            vertex = New List(Of MstsVertex)
                        End Sub 'New

                        ''' <summary>
                        ''' Returns the first vertex that matches on vtx state, point, first uv
                        ''' index and normal, and appends one only when none matches. It never
                        ''' returns -1. The prim state is not compared, so a vertex added for one
                        ''' prim state also serves other prim states that share its vtx state.
                        ''' </summary>
                        Public Function Add(ByVal prim_state_idx As UInteger, ByVal vtx_state_idx As UInteger, _
                            ByVal point_idx As UInteger, ByVal normal_idx As UInteger, _
                            ByVal uvpoint_idx As UInteger) As Long
                            'return the index
                            Add = IndexOf(vtx_state_idx, point_idx, uvpoint_idx, normal_idx)
                            ' -1 means no vertex matched, so a new one is appended. The second
                            ' lookup then returns the appended vertex, Count - 1, because the
                            ' first lookup found no earlier equal vertex.
                            If Add = -1 Then
                                vertex.Add(New MstsVertex(prim_state_idx, vtx_state_idx, point_idx, normal_idx, uvpoint_idx))
                                ' num moves in step with the list during a build, and it is
                                ' written as stored.
                                num.value += 1
                                'return the index
                                Add = IndexOf(vtx_state_idx, point_idx, uvpoint_idx, normal_idx)
                            End If
                        End Function 'Add


                        ''' <summary>
                        ''' No return type is declared, so the Integer result reaches Add as an
                        ''' Object and is converted to Long there.
                        ''' </summary>
                        Public Function IndexOf(ByVal vtx_state_idx As UInteger, ByVal point_idx As UInteger, _
                                                ByVal uvpoint_idx As UInteger, ByVal normal_idx As UInteger)
                            Dim SearchIndex As Integer = -1
                            For i As Integer = 0 To vertex.Count - 1
                                Dim v As MstsVertex = vertex.Item(i)
                                If v.vtxStateIdx = vtx_state_idx And _
                                    v.pointIdx.value = point_idx And _
                                    v.vertex_uvs.uvIdxs.Item(0).value = uvpoint_idx And _
                                    v.normalIdx.value = normal_idx Then
                                    SearchIndex = i
                                    Exit For
                                End If
                            Next
                            IndexOf = SearchIndex
                        End Function 'IndexOf


                        Public Overrides Function HasContent() As Boolean
                            Return num.value > 0
                        End Function 'OverridesHasContent

                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            ' Reading replaces the list. The build-time fields of every vertex
                            ' read stay 0.
                            vertex = New List(Of MstsVertex)
                            stream.ReadUint(num)
                            Do Until stream.IsAtEnd(Token)
                                Dim t As MstsToken = stream.PeekStart
                                Select Case t.Name
                                    Case "vertex"
                                        ' The zero indices are placeholders that the vertex's own
                                        ' reader replaces.
                                        Dim v As New MstsVertex(0, 0, 0, 0, 0)
                                        v.ReadFromStream(t, stream)
                                        Me.vertex.Add(v)
                                    Case Else : ParserUnexpectedChild(t, stream) : Return
                                End Select
                                stream.SkipWhiteSpace()
                            Loop
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            ' num is written as stored, coming either from Add during a build or
                            ' from the file.
                            stream.WriteUint(num)
                            For Each v As MstsVertex In Me.vertex
                                v.WriteToStream(stream, indent)
                            Next
                        End Sub 'WriteContentToStream


                    End Class

                    ''' <summary>
                    ''' One vertex: flags, point and normal positions, two colours and a vertex_uvs
                    ''' block. The build-time fields sit alongside but are not serialised.
                    ''' </summary>
                    Public Class MstsVertex
                        Inherits MstsParameter
                        Public flags As MstsDword
                        ''' <summary>
                        ''' originalIdx, primStateIdx and vtxStateIdx are build-time fields that are
                        ''' neither read nor written. Vertices read from a file keep 0 in them.
                        ''' </summary>
                        Public originalIdx As Integer
                        Public primStateIdx As Integer
                        Public vtxStateIdx As Integer
                        Public pointIdx As MstsUint
                        Public normalIdx As MstsUint
                        Public colour1 As MstsDword 'ffRRGGBB
                        Public colour2 As MstsDword
                        Public vertex_uvs As MstsVertexUvs

                        Public Sub New(ByVal prim_state_idx As UInteger, ByVal vtx_state_idx As UInteger, _
                                       ByVal point_idx As UInteger, ByVal normal_idx As UInteger, _
                                       ByVal uvpoint_idx As UInteger)
                            MyBase.New("vertex")
                            primStateIdx = prim_state_idx
                            vtxStateIdx = vtx_state_idx
                            flags = New MstsDword("flags", 0)
                            pointIdx = New MstsUint("pointIdx", point_idx)
                            normalIdx = New MstsUint("normalIdx", normal_idx)
                            ' Both colours are the same fixed values for every vertex built here,
                            ' and reading replaces them.
                            colour1 = New MstsDword("colour1", UInteger.Parse("FF969696", System.Globalization.NumberStyles.HexNumber))
                            colour2 = New MstsDword("colour2", UInteger.Parse("ff808080", System.Globalization.NumberStyles.HexNumber))
                            vertex_uvs = New MstsVertexUvs(uvpoint_idx)
                        End Sub 'New

                        Public Overrides Function HasContent() As Boolean
                            Return True
                        End Function 'OverridesHasContent

                        ''' <summary>
                        ''' Only the serialised values are read. originalIdx, primStateIdx and
                        ''' vtxStateIdx keep their constructor values.
                        ''' </summary>
                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            stream.ReadDword(flags)
                            stream.ReadUint(pointIdx)
                            stream.ReadUint(normalIdx)
                            stream.ReadDword(colour1)
                            stream.ReadDword(colour2)
                            Dim t As MstsToken = stream.PeekStart
                            ' vertex_uvs is a nested element, so its token is peeked and handed to
                            ' its reader after the five scalars.
                            vertex_uvs.ReadFromStream(t, stream)
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            stream.WriteDword(flags)
                            stream.WriteUint(pointIdx)
                            stream.WriteUint(normalIdx)
                            stream.WriteDword(colour1)
                            stream.WriteDword(colour2)
                            vertex_uvs.WriteToStream(stream, indent)
                        End Sub 'WriteContentToStream

                        ''' <summary>
                        ''' A count followed by uv positions. Vertices built here have exactly one,
                        ''' which is the one Vertices.IndexOf compares.
                        ''' </summary>
                        Public Class MstsVertexUvs
                            Inherits MstsParameter
                            Public num As MstsUint
                            Public uvIdxs As List(Of MstsUint)

                            Public Sub New(ByVal uv_point_idx As UInteger)
                                MyBase.New("vertex_uvs")
                                num = New MstsUint("num", 1)
                                uvIdxs = New List(Of MstsUint)
                                uvIdxs.Add(New MstsUint("uvidx", uv_point_idx))
                            End Sub 'New

                            Public Overrides Function HasContent() As Boolean
                                Return False
                            End Function 'OverridesHasContent

                            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                ' Reading replaces the list with the file's positions, read until
                                ' the end token.
                                uvIdxs = New List(Of MstsUint)
                                stream.ReadUint(num)
                                Do Until stream.IsAtEnd(Token)
                                    Dim i As New MstsUint("uvidx", 0)
                                    stream.ReadUint(i)
                                    Me.uvIdxs.Add(i)
                                Loop
                            End Sub 'readcontentfromstream

                            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                stream.WriteUint(num)
                                For Each i As MstsUint In Me.uvIdxs
                                    stream.WriteUint(i)
                                Next
                            End Sub 'WriteContentToStream
                        End Class

                    End Class

                    ''' <summary>
                    ''' The vertex runs of one sub-object, one set per vtx state after SortVertices.
                    ''' Each set records where its run starts and how many vertices it holds.
                    ''' </summary>
                    Public Class MstsVertexSets
                        Inherits MstsParameter
                        Public num As MstsUint
                        Public vertex_set As List(Of MstsVertexSet)

                        Public Sub New()
                            MyBase.New("vertex_sets")
                            num = New MstsUint("num", 0)
                            vertex_set = New List(Of MstsVertexSet)
                        End Sub 'New

                        ''' <summary>
                        ''' startIdx is the vertex count of the sets already present, so sets laid
                        ''' end to end cover the sorted vertices without gaps. A set's numIdx must
                        ''' be final before the next set is added.
                        ''' </summary>
                        Public Sub Add(ByVal vtxStateIdx As Integer)
                            ' Example: if sets with numIdx 4 and 2 are already present, the new
                            ' set gets startVtxIdx 6.
                            Dim startIdx As UInteger = 0
                            For Each vs As MstsVertexSet In Me.vertex_set
                                startIdx += vs.numIdx.value
                            Next
                            Me.vertex_set.Add(New MstsVertexSet(vtxStateIdx, startIdx))
                            Me.num.value += 1
                        End Sub

                        ''' <summary>
                        ''' Empties the list and resets num, so SortVertices can rebuild the sets
                        ''' from scratch.
                        ''' </summary>
                        Public Sub Clear()
                            Me.vertex_set.Clear()
                            Me.num.value = 0
                        End Sub

                        ''' <summary>
                        ''' There is no early exit, so this returns the last set with the given
                        ''' state, or -1.
                        ''' </summary>
                        Public Function IndexOf(ByVal vtxStateIdx As UInteger) As Integer
                            Dim SearchIndex As Integer = -1
                            For i As Integer = 0 To vertex_set.Count - 1
                                If Me.vertex_set.Item(i).vtxStateIdx.value = vtxStateIdx Then
                                    SearchIndex = i
                                End If
                            Next
                            IndexOf = SearchIndex
                        End Function

                        Public Overrides Function HasContent() As Boolean
                            Return num.value > 0
                        End Function 'OverridesHasContent

                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            ' Reading replaces the list and takes num from the file.
                            vertex_set = New List(Of MstsVertexSet)
                            stream.ReadUint(num)
                            Do Until stream.IsAtEnd(Token)
                                Dim t As MstsToken = stream.PeekStart
                                Select Case t.Name
                                    Case "vertex_set"
                                        Dim vs As New MstsVertexSet(0, 0)
                                        vs.ReadFromStream(t, stream)
                                        Me.vertex_set.Add(vs)
                                    Case Else : ParserUnexpectedChild(t, stream) : Return
                                End Select
                                stream.SkipWhiteSpace()
                            Loop
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            stream.WriteUint(num)
                            For Each vs As MstsVertexSet In Me.vertex_set
                                vs.WriteToStream(stream, indent)
                            Next
                        End Sub 'WriteContentToStream


                        ''' <summary>
                        ''' Three values: vtxStateIdx, startVtxIdx and numIdx.
                        ''' </summary>
                        Public Class MstsVertexSet
                            Inherits MstsParameter
                            Public vtxStateIdx As MstsUint
                            Public startVtxIdx As MstsUint
                            Public numIdx As MstsUint

                            ''' <summary>
                            ''' numIdx starts at 0, and Increment raises it once per vertex in the
                            ''' run.
                            ''' </summary>
                            Public Sub New(ByVal vtx_state_idx As UInteger, Optional ByVal startIdx As UInteger = 0)
                                MyBase.New("vertex_set")
                                vtxStateIdx = New MstsUint("vtxStateIdx", vtx_state_idx)
                                startVtxIdx = New MstsUint("startVtxIdx", startIdx)
                                numIdx = New MstsUint("numIdx", 0)
                            End Sub 'New

                            ''' <summary>
                            ''' Example: a set incremented three times reports numIdx 3.
                            ''' </summary>
                            Public Sub Increment()
                                numIdx.value += 1
                            End Sub

                            Public Overrides Function HasContent() As Boolean
                                Return False
                            End Function 'OverridesHasContent

                            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                stream.ReadUint(vtxStateIdx)
                                stream.ReadUint(startVtxIdx)
                                stream.ReadUint(numIdx)
                            End Sub 'readcontentfromstream

                            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                stream.WriteUint(vtxStateIdx)
                                stream.WriteUint(startVtxIdx)
                                stream.WriteUint(numIdx)
                            End Sub 'WriteContentToStream
                        End Class

                    End Class

                    ''' <summary>
                    ''' The primitives of one sub-object, one per prim state used, each written as a
                    ''' prim_state_idx element followed by an indexed_trilist.
                    ''' </summary>
                    Public Class MstsPrimitives
                        Inherits MstsParameter
                        Public num As MstsUint
                        ''' <summary>
                        ''' Keyed on prim state position, and each item also holds that key in its
                        ''' prim_state_idx. Items are written by enumerating the dictionary's
                        ''' values.
                        ''' </summary>
                        Public prim_item As Dictionary(Of UInteger, MstsPrimItem)


                        Public Sub New()
                            MyBase.New("primitives")
                            num = New MstsUint("num", 0)
                            prim_item = New Dictionary(Of UInteger, MstsPrimItem)
                        End Sub 'New

                        ''' <summary>
                        ''' num counts child elements as they are written, two per prim item
                        ''' (prim_state_idx and indexed_trilist). Example: 3 prim states give num 6.
                        ''' </summary>
                        Public Sub Add(ByVal prim_idx As UInteger)
                            If prim_item.ContainsKey(prim_idx) = False Then
                                prim_item.Add(prim_idx, New MstsPrimItem(prim_idx))
                                num.value += 2
                            End If
                        End Sub 'Add

                        ''' <summary>
                        ''' Returns the triangle count, not the vertex count. Each triangle puts two
                        ''' values into normal_idxs, so half of that list's length is its triangle
                        ''' count. Example: 8 values give 4.
                        ''' </summary>
                        Public Function VertexCount() As Integer
                            VertexCount = 0
                            For Each prim As MstsPrimItem In Me.prim_item.Values
                                ' The division is floating point. AddMesh always adds normal
                                ' values in pairs, so the counts it builds are even and no
                                ' rounding occurs.
                                VertexCount += prim.indexed_trilist.normal_idxs.idxs.Count / 2
                            Next
                        End Function

                        Public Overrides Function HasContent() As Boolean
                            Return num.value > 0
                        End Function 'OverridesHasContent

                        ''' <summary>
                        ''' Reads prim items until the end token without checking their names. Items
                        ''' are keyed on their prim state index, so two items with the same index
                        ''' make Dictionary.Add throw ArgumentException.
                        ''' </summary>
                        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                            prim_item = New Dictionary(Of UInteger, MstsPrimItem)
                            stream.ReadUint(num)
                            Do Until stream.IsAtEnd(Token)
                                Dim c As New MstsPrimItem(0)
                                c.readfromstream(stream)
                                ' The key comes from the prim_state_idx just read, so items keep
                                ' their file positions as keys.
                                Me.prim_item.Add(c.prim_state_idx.prim.value, c)
                                stream.SkipWhiteSpace()
                            Loop
                        End Sub 'readcontentfromstream

                        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                            ' num is written as stored: two per item after Add, or the file's
                            ' value after a read.
                            stream.WriteUint(num)
                            For Each c As MstsPrimItem In Me.prim_item.Values
                                c.WriteToStream(stream, indent)
                            Next
                        End Sub 'WriteContentToStream

                        ''' <summary>
                        ''' This class is not an MstsParameter and writes no enclosing token of its
                        ''' own. In the file, a prim item is its two children side by side, which is
                        ''' why MstsPrimitives counts two per item.
                        ''' </summary>
                        Public Class MstsPrimItem
                            ''' <summary>
                            ''' prim_state_idx and indexed_trilist are the two elements that stand
                            ''' for one prim item in the file, and they are always written in that
                            ''' order.
                            ''' </summary>
                            Public prim_state_idx As MstsPrimStateIdx
                            Public indexed_trilist As MstsIndexedTriList

                            ''' <summary>
                            ''' Both children start out empty except for the prim state position.
                            ''' </summary>
                            Public Sub New(ByVal prim_idx As UInteger)
                                prim_state_idx = New MstsPrimStateIdx(prim_idx)
                                indexed_trilist = New MstsIndexedTriList
                            End Sub 'New

                            ''' <summary>
                            ''' Peeks before each child, so the file must place the prim_state_idx
                            ''' element first and the indexed_trilist immediately after it.
                            ''' </summary>
                            Public Sub readfromstream(ByVal stream As MstsStreamReader)
                                Dim t As MstsToken = stream.PeekStart
                                prim_state_idx.ReadFromStream(t, stream)
                                t = stream.PeekStart
                                indexed_trilist.ReadFromStream(t, stream)
                            End Sub

                            Public Sub WriteToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                prim_state_idx.WriteToStream(stream, indent)
                                indexed_trilist.WriteToStream(stream, indent)
                            End Sub

                            ''' <summary>
                            ''' Holds one prim state position, which is also the item's dictionary
                            ''' key.
                            ''' </summary>
                            Public Class MstsPrimStateIdx
                                Inherits MstsParameter
                                Public prim As MstsUint

                                Public Sub New(ByVal prim_idx As UInteger)
                                    MyBase.New("prim_state_idx")
                                    prim = New MstsUint("prim", prim_idx)
                                End Sub 'New

                                Public Overrides Function HasContent() As Boolean
                                    Return False
                                End Function 'OverridesHasContent

                                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                    stream.ReadUint(prim)
                                End Sub 'readcontentfromstream

                                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                    stream.WriteUint(prim)
                                End Sub 'WriteContentToStream
                            End Class

                            ''' <summary>
                            ''' Three child elements: vertex_idxs, normal_idxs and flags, in fixed
                            ''' order.
                            ''' </summary>
                            Public Class MstsIndexedTriList
                                Inherits MstsParameter
                                Public vertex_idxs As MstsVertexIdxs
                                Public normal_idxs As MstsNormalIdxs
                                Public flags As MstsFlags

                                Public Sub New()
                                    MyBase.New("indexed_trilist")
                                    vertex_idxs = New MstsVertexIdxs
                                    normal_idxs = New MstsNormalIdxs
                                    flags = New MstsFlags
                                End Sub 'New

                                ''' <summary>
                                ''' Adds one triangle while keeping the 3:2:1 ratio of vertex
                                ''' indices, normal values and flags that the geometry counts
                                ''' assume.
                                ''' </summary>
                                Public Sub Add(ByVal vertex_idx1 As UInteger, ByVal vertex_idx2 As UInteger, ByVal vertex_idx3 As UInteger, _
                                               ByVal normal_idx As UInteger)
                                    vertex_idxs.Add(vertex_idx1, vertex_idx2, vertex_idx3)
                                    normal_idxs.Add(normal_idx)
                                    flags.Add(0)
                                End Sub 'Add

                                Public Overrides Function HasContent() As Boolean
                                    Return True
                                End Function 'OverridesHasContent

                                ''' <summary>
                                ''' The three children are peeked and read one after another, in the
                                ''' same order as the writer emits them.
                                ''' </summary>
                                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                    Dim t As MstsToken = stream.PeekStart
                                    vertex_idxs.ReadFromStream(t, stream)
                                    t = stream.PeekStart
                                    normal_idxs.ReadFromStream(t, stream)
                                    t = stream.PeekStart
                                    flags.ReadFromStream(t, stream)
                                End Sub 'readcontentfromstream

                                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                    vertex_idxs.WriteToStream(stream, indent)
                                    normal_idxs.WriteToStream(stream, indent)
                                    flags.WriteToStream(stream, indent)
                                End Sub 'WriteContentToStream

                                ''' <summary>
                                ''' A flat list of vertex positions, three per triangle, pointing
                                ''' into the sub-object's vertices.
                                ''' </summary>
                                Public Class MstsVertexIdxs
                                    Inherits MstsParameter
                                    Public num As MstsUint
                                    Public idxs As List(Of MstsUint)

                                    Public Sub New()
                                        MyBase.New("vertex_idxs")
                                        num = New MstsUint("num", 0)
                                        idxs = New List(Of MstsUint)
                                    End Sub 'New

                                    Public Sub Add(ByVal vertex_idx1 As UInteger, ByVal vertex_idx2 As UInteger, ByVal vertex_idx3 As UInteger)
                                        idxs.Add(New MstsUint("idx1", vertex_idx1))
                                        idxs.Add(New MstsUint("idx2", vertex_idx2))
                                        idxs.Add(New MstsUint("idx3", vertex_idx3))
                                        ' num rises by three per triangle, and the writer recounts
                                        ' it from the list.
                                        num.value += 3
                                    End Sub 'Add

                                    Public Overrides Function HasContent() As Boolean
                                        Return False
                                    End Function 'OverridesHasContent

                                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                        stream.ReadUint(num)
                                        Do Until stream.IsAtEnd(Token)
                                            ' Reads in groups of three until the end token and
                                            ' appends to idxs without clearing it.
                                            Dim i1 As New MstsUint("idx1", 0)
                                            Dim i2 As New MstsUint("idx2", 0)
                                            Dim i3 As New MstsUint("idx3", 0)
                                            stream.ReadUint(i1)
                                            stream.ReadUint(i2)
                                            stream.ReadUint(i3)
                                            Me.idxs.Add(i1)
                                            Me.idxs.Add(i2)
                                            Me.idxs.Add(i3)
                                        Loop
                                    End Sub 'readcontentfromstream

                                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                        num.value = Me.idxs.Count
                                        stream.WriteUint(num)
                                        For Each i As MstsUint In Me.idxs
                                            stream.WriteUint(i)
                                        Next
                                    End Sub 'WriteContentToStream
                                End Class

                                ''' <summary>
                                ''' Two values per triangle: the face normal's position followed by
                                ''' a second value.
                                ''' </summary>
                                Public Class MstsNormalIdxs
                                    Inherits MstsParameter
                                    Public num As MstsUint
                                    Public idxs As List(Of MstsUint)

                                    Public Sub New()
                                        MyBase.New("normal_idxs")
                                        num = New MstsUint("num", 0)
                                        idxs = New List(Of MstsUint)
                                    End Sub 'New

                                    ''' <summary>
                                    ''' Two values per triangle (the normal index, then 3) against
                                    ''' one step of num. num is written as stored, so it counts
                                    ''' triangles while twice as many values follow it.
                                    ''' </summary>
                                    Public Sub Add(ByVal normal_idx As UInteger)
                                        idxs.Add(New MstsUint("idx", normal_idx))
                                        idxs.Add(New MstsUint("verts", 3))
                                        num.value += 1
                                    End Sub 'Add

                                    Public Overrides Function HasContent() As Boolean
                                        Return False
                                    End Function 'OverridesHasContent

                                    ''' <summary>
                                    ''' Reads value pairs until the end token and appends to idxs.
                                    ''' num is taken from the file.
                                    ''' </summary>
                                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                        stream.ReadUint(num)
                                        Do Until stream.IsAtEnd(Token)
                                            Dim i1 As New MstsUint("idx", 0)
                                            Dim i2 As New MstsUint("verts", 0)
                                            stream.ReadUint(i1)
                                            stream.ReadUint(i2)
                                            Me.idxs.Add(i1)
                                            Me.idxs.Add(i2)
                                        Loop
                                    End Sub 'readcontentfromstream

                                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                        stream.WriteUint(num)
                                        For Each i As MstsUint In Me.idxs
                                            stream.WriteUint(i)
                                        Next
                                    End Sub 'WriteContentToStream
                                End Class

                                ''' <summary>
                                ''' One dword flag per triangle. AddMesh always adds 0.
                                ''' </summary>
                                Public Class MstsFlags
                                    Inherits MstsParameter
                                    Public num As MstsUint
                                    Public flags As List(Of MstsDword)

                                    Public Sub New()
                                        MyBase.New("flags")
                                        num = New MstsUint("num", 0)
                                        flags = New List(Of MstsDword)
                                    End Sub 'New

                                    ''' <summary>
                                    ''' num rises with each flag and is written as stored.
                                    ''' </summary>
                                    Public Sub Add(ByVal flag As UInteger)
                                        flags.Add(New MstsDword("flag", flag))
                                        num.value += 1
                                    End Sub 'Add

                                    Public Overrides Function HasContent() As Boolean
                                        Return False
                                    End Function 'OverridesHasContent

                                    ''' <summary>
                                    ''' Reads dwords until the end token and appends them to flags.
                                    ''' </summary>
                                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                                        stream.ReadUint(num)
                                        Do Until stream.IsAtEnd(Token)
                                            Dim i1 As New MstsDword("flg", 0)
                                            stream.ReadDword(i1)
                                            Me.flags.Add(i1)
                                        Loop
                                    End Sub 'readcontentfromstream

                                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                                        stream.WriteUint(num)
                                        For Each i As MstsDword In Me.flags
                                            stream.WriteDword(i)
                                        Next
                                    End Sub 'WriteContentToStream
                                End Class
                            End Class
                        End Class

                    End Class
                End Class
            End Class
#End Region

        End Class

    End Class

#End Region

#Region "Vector and Volume classes used in calculations"

    ''' <summary>
    ''' An axis-aligned box around the added points, plus a radius. Min starts at Single.MaxValue
    ''' and max at Single.MinValue. Because these sum to 0, an empty Volume reports Centre (0,0,0)
    ''' and Radius 0, and so does a sub-object that ends up with no faces.
    ''' </summary>
    Public Class Volume
        ''' <summary>
        ''' Starting min at the largest Single and max at the smallest means the first Add sets
        ''' every bound from that first point.
        ''' </summary>
        Public Sub New()
            min_x = Single.MaxValue
            min_y = Single.MaxValue
            min_z = Single.MaxValue

            max_x = Single.MinValue
            max_y = Single.MinValue
            max_z = Single.MinValue
        End Sub 'New

        Private min_x As Single
        Private min_y As Single
        Private min_z As Single
        Private max_x As Single
        Private max_y As Single
        Private max_z As Single
        ''' <summary>
        ''' r starts at 0 and only ever grows, so Radius never shrinks as points are added.
        ''' </summary>
        Private r As Single

        Public ReadOnly Property Radius() As Single
            Get
                Return r
            End Get
        End Property

        Public Sub Add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            ' Each bound has its own If, so a single first point sets both the minimum and the
            ' maximum of every axis.
            If x < min_x Then min_x = x
            If x > max_x Then max_x = x
            If y < min_y Then min_y = y
            If y > max_y Then max_y = y
            If z < min_z Then min_z = z
            If z > max_z Then max_z = z

            'update the radius
            Dim v As Vector = Me.Centre
            ' The radius is the distance from the box centre to the (max_x, max_y, max_z) corner,
            ' which is half the box diagonal. The box only grows, so keeping the larger value
            ' keeps the current half-diagonal. Example: points (0,0,0) and (2,4,4) give centre
            ' (1,2,2) and radius sqrt(1+4+4) = 3. This sphere encloses the whole box, so it can be
            ' larger than the tightest sphere around the points.
            Dim nxt As Single = Math.Sqrt((max_x - v.X) ^ 2 + (max_y - v.Y) ^ 2 + (max_z - v.Z) ^ 2)
            If nxt > r Then r = nxt
        End Sub 'Add

        ''' <summary>
        ''' The centre is recomputed on every read and returned as a new Vector. Changing the
        ''' returned value does not move the box.
        ''' </summary>
        Public ReadOnly Property Centre() As Vector
            Get
                Centre = New Vector
                Centre.X = (max_x + min_x) / 2
                Centre.Y = (max_y + min_y) / 2
                Centre.Z = (max_z + min_z) / 2
            End Get
        End Property

    End Class


    ''' <summary>
    ''' A plain mutable triple returned by Volume.Centre. It is separate from MstsVector, which is a
    ''' file element, and it is never written to a stream.
    ''' </summary>
    Public Class Vector
        Public Sub New()
            X = 0
            Y = 0
            Z = 0
        End Sub 'New

        Public X As Single
        Public Y As Single
        Public Z As Single

    End Class

#End Region

End Class
