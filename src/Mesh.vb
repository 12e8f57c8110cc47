''' <summary>
''' Collects triangles into level-of-detail tables keyed by distance, each holding sub-objects keyed
''' by id, which hold named parts whose faces live in a growable array; materials sit in a separate
''' table keyed by name. A level of detail must be added with AddLod before AddTriangle uses its
''' distance, and AddTriangle then creates the sub-object and part on their first triangle. Each
''' triangle built from three vertices computes its face normal at once, and calcVertexNormals walks
''' every level, sub-object and part to turn those face normals into per-vertex normals averaged
''' within smoothing groups.
''' </summary>
Public Class Mesh
    'Contains all triangles with equal attributes
    Public ProfileRef As String = ""
    Public Materials As Dictionary(Of String, MeshMaterial)
    Public Lod As New Dictionary(Of Single, MeshLod)

    Public Sub New()
        Materials = New Dictionary(Of String, MeshMaterial)
    End Sub

    Public Sub AddLod(ByVal distance As Single)
        ' A distance of zero or below only raises a message box; execution goes on and the level
        ' is still added.
        If distance <= 0 Then MsgBox("Invalid LOD distance:" & distance.ToString)
        ' Adding an existing distance again is ignored, so its sub-objects are kept.
        If Not Lod.ContainsKey(distance) Then Lod.Add(distance, New MeshLod(distance))
    End Sub

    Public Sub calcVertexNormals()
        For Each theLod In Lod.Values
            ' Each level is stored under its own distance, so this lookup returns theLod itself.
            Lod(theLod.distance).CalcVertexNormals()
        Next
    End Sub

    Public Sub AddMaterial(ByVal name As String, ByVal shader As String, ByVal filter As String, ByVal image As String, ByVal lightMatIdx As Integer, ByVal mipmaplodbias As Single, ByVal alphaTestMode As UInt32, ByVal zbias As Single, ByVal zbufMode As UInt32)
        ' Dictionary.Add throws ArgumentException when a material with the same name already
        ' exists.
        Materials.Add(name, New MeshMaterial(name, shader, filter, image, lightMatIdx, mipmaplodbias, alphaTestMode, zbias, zbufMode))
    End Sub

    Public Sub AddTriangle(ByVal name As String, ByVal partname As String, ByVal org_x As Single, ByVal org_y As Single, ByVal org_z As Single, ByVal parent As String, ByVal distance As Single, ByVal sub_object_id As UInt32, ByVal aTriangle As MeshLod.MeshSubObject.MeshTriangle)
        ' Throws KeyNotFoundException unless AddLod was called for this distance. The sub-object
        ' is created only by the first triangle with its id, so name, parent and origin passed on
        ' later calls are ignored.
        Lod(distance).Add(sub_object_id, name, parent, org_x, org_y, org_z)
        ' A part is created on its first triangle and records only that triangle's material; later
        ' triangles with other materials are appended without extending the list.
        If Not Lod(distance).sub_objects(sub_object_id).parts.ContainsKey(partname) Then
            Dim aPart As New MeshLod.MeshSubObject.meshPart
            aPart.material.Add(aTriangle.material)
            aPart.partName = partname
            Lod(distance).sub_objects(sub_object_id).parts.Add(aPart.partName, aPart)
        End If
        Lod(distance).sub_objects(sub_object_id).parts(partname).faces.Add(aTriangle)
    End Sub

    Public Class MeshMaterial
        Public name As String
        Public shader As String
        Public filter As String
        Public image As String
        Public lightMatIdx As Integer
        Public mipMapLodBias As Single
        Public alphaTestMode As UInt32
        Public zBias As Single
        Public zBufMode As UInt32
        Public isUsed As Boolean

        Public Sub New(ByVal aName As String, _
                       ByVal aShader As String, _
                       ByVal aFilter As String, _
                       ByVal anImage As String, _
                       ByVal aLightMatIdx As Integer, _
                       ByVal aMipMapLodBias As Single, _
                       ByVal aAlphaTestMode As UInt32, _
                       ByVal aZBias As Single, _
                       ByVal aZbufMode As UInt32)
            name = aName
            shader = aShader
            filter = aFilter
            image = anImage
            lightMatIdx = aLightMatIdx
            mipMapLodBias = aMipMapLodBias
            alphaTestMode = aAlphaTestMode
            zBias = aZBias
            zBufMode = aZbufMode
            isUsed = False
        End Sub
    End Class

    Public Class MeshLod
        Public distance As Single
        Public sub_objects As New Dictionary(Of UInt32, MeshSubObject)

        Public Sub New(ByVal lod_distance As Single)
            distance = lod_distance
        End Sub

        Public Sub Add(ByVal sub_object_id As UInt32, ByVal name As String, ByVal parent As String, ByVal org_x As Single, ByVal org_y As Single, ByVal org_z As Single)
            ' The UInt32 id is narrowed to the Byte parameter of MeshSubObject, so an id above 255
            ' raises OverflowException.
            If Not sub_objects.ContainsKey(sub_object_id) Then sub_objects.Add(sub_object_id, New MeshSubObject(sub_object_id, name, parent, org_x, org_y, org_z))
        End Sub

        Public Sub CalcVertexNormals()
            For Each subObject As MeshSubObject In sub_objects.Values
                subObject.CalcVertexNormals()
            Next
        End Sub

        ''' <summary>
        ''' Holds one sub-object's name, parent name and origin, with its parts keyed by part name.
        ''' </summary>
        Public Class MeshSubObject
            Public name As String
            Public parent As String
            Public subobjectid As Byte
            Public origin_x As Single
            Public origin_y As Single
            Public origin_z As Single
            Public parts As Dictionary(Of String, meshPart)

            Public Sub New(ByVal sub_object_id As Byte, ByVal aName As String, ByVal aParent As String, ByVal org_x As Single, ByVal org_y As Single, ByVal org_z As Single)
                subobjectid = sub_object_id
                name = aName
                parent = aParent
                origin_x = org_x
                origin_y = org_y
                origin_z = org_z
                parts = New Dictionary(Of String, meshPart)
            End Sub

            Public Sub AddTriangle(ByVal partName As String, ByVal triangle As MeshTriangle)
                ' The part must already exist, as Mesh.AddTriangle makes it; an unknown name
                ' raises KeyNotFoundException.
                parts(partName).faces.Add(triangle)
            End Sub

            Public Sub CalcVertexNormals()
                Dim aPart As meshPart
                For Each aPart In parts.Values
                    aPart.CalcVertexNormals()
                Next
            End Sub

            ''' <summary>
            ''' Groups faces under one part name; CalcVertexNormals compares faces only within one
            ''' part, so vertices in different parts never pool their normals.
            ''' </summary>
            Public Class meshPart

                Public partName As String
                Public material As New List(Of String)
                Public faces As New MeshFaces

                Public Sub New()
                    partName = ""
                End Sub

                Public Sub CalcVertexNormals()
                    'Stage 1: Clear the vertex normals. Quads share vertices between their two
                    ' faces, so a vertex may be reached through more than one face below.
                    Dim i As Integer
                    ' Clearing must come first because Stage 2 accumulates with AddNormal; without
                    ' it a second run would add onto the previous normalised values.
                    For i = 0 To faces.count - 1
                        faces.face(i).vertex1.nx = 0
                        faces.face(i).vertex1.ny = 0
                        faces.face(i).vertex1.nz = 0

                        faces.face(i).vertex2.nx = 0
                        faces.face(i).vertex2.ny = 0
                        faces.face(i).vertex2.nz = 0

                        faces.face(i).vertex3.nx = 0
                        faces.face(i).vertex3.ny = 0
                        faces.face(i).vertex3.nz = 0
                    Next
                    'Stage 2: Renormalise all common vertices defined by all faces in the same smooth group
                    Dim jj As Integer
                    Dim ii As Integer
                    ' Every face is compared with every face, so cost grows with the square of the
                    ' face count. Matching needs exactly equal positions and the same
                    ' smooth_group: a vertex shared by faces with normals (0,0,1) and (1,0,0) sums
                    ' to (1,0,1), which Stage 3 turns into (0.707,0,0.707).
                    For jj = 0 To faces.count - 1
                        For ii = 0 To faces.count - 1
                            ' Each vertex sums the normals of every face at its position, its own
                            ' included; a vertex reached through two faces gets that sum twice,
                            ' which Stage 3 normalises to the same direction.
                            If faces.face(jj).smooth_group = faces.face(ii).smooth_group Then
                                If faces.face(jj).vertex1.IsMatch(faces.face(ii).vertex1) Then faces.face(jj).vertex1.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex1.IsMatch(faces.face(ii).vertex2) Then faces.face(jj).vertex1.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex1.IsMatch(faces.face(ii).vertex3) Then faces.face(jj).vertex1.AddNormal(faces.face(ii).normal)

                                If faces.face(jj).vertex2.IsMatch(faces.face(ii).vertex1) Then faces.face(jj).vertex2.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex2.IsMatch(faces.face(ii).vertex2) Then faces.face(jj).vertex2.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex2.IsMatch(faces.face(ii).vertex3) Then faces.face(jj).vertex2.AddNormal(faces.face(ii).normal)

                                If faces.face(jj).vertex3.IsMatch(faces.face(ii).vertex1) Then faces.face(jj).vertex3.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex3.IsMatch(faces.face(ii).vertex2) Then faces.face(jj).vertex3.AddNormal(faces.face(ii).normal)
                                If faces.face(jj).vertex3.IsMatch(faces.face(ii).vertex3) Then faces.face(jj).vertex3.AddNormal(faces.face(ii).normal)
                            End If
                        Next
                    Next
                    'Stage 3: Normalise the vertex normals
                    For ii = 0 To faces.count - 1
                        ' Runs only after all sums are complete; a vertex whose sum is zero, such
                        ' as where opposite normals cancel, ends with a zero normal.
                        faces.face(ii).vertex1.Normalise()
                        faces.face(ii).vertex2.Normalise()
                        faces.face(ii).vertex3.Normalise()
                    Next
                End Sub
            End Class

            ''' <summary>
            ''' Holds faces in an array that starts with 4097 slots; only indices below count are
            ''' filled and the remaining slots stay Nothing, so loops must stop at count.
            ''' </summary>
            Public Class MeshFaces
                Public face(4096) As MeshTriangle
                Private fnumFaces As UInt32

                Public Sub New()
                    fnumFaces = 0
                End Sub

                Public ReadOnly Property count As UInt32
                    Get
                        Return fnumFaces
                    End Get
                End Property

                Public Sub Add(ByVal aFace As MeshTriangle)
                    face(fnumFaces) = aFace
                    fnumFaces += 1
                    ' count returns fnumFaces, so this test holds on every call and the array is
                    ' regrown each time to fnumFaces + 4097 slots, keeping existing faces; after
                    ' the first face it has 4098.
                    If fnumFaces >= count Then
                        ReDim Preserve face(fnumFaces + 4096)
                    End If
                End Sub

            End Class

            Public Class MeshTriangle
                'This structure has it's vertices sorted clockwise and is unindexed
                '= Backwards for DirectX
                Public material As String
                ''' <summary>
                ''' Neither constructor sets parent or obj.
                ''' </summary>
                Public parent As String
                Public obj As String
                Public smooth_group As Byte
                Public vertex1 As MeshPoint
                Public vertex2 As MeshPoint
                Public vertex3 As MeshPoint
                Public normal As MeshNormal

                ''' <summary>
                ''' Leaves the normal at zero; call CalcFaceNormal once the vertices are set.
                ''' </summary>
                Public Sub New()
                    material = ""
                    vertex1 = New MeshPoint
                    vertex2 = New MeshPoint
                    vertex3 = New MeshPoint
                    normal = New MeshNormal
                End Sub

                Public Sub New(ByVal aMaterial As String, _
                               ByVal aSmoothGroup As Byte, _
                               ByVal aVertex1 As MeshPoint, _
                               ByVal aVertex2 As MeshPoint, _
                               ByVal aVertex3 As MeshPoint)
                    material = aMaterial
                    smooth_group = aSmoothGroup
                    ' Vertices are kept by reference, so a MeshPoint passed to several triangles
                    ' is shared and changes to its normal show in each of them.
                    vertex1 = aVertex1
                    vertex2 = aVertex2
                    vertex3 = aVertex3
                    normal = New MeshNormal
                    CalcFaceNormal()
                End Sub

                Public Sub CalcFaceNormal()
                    Dim vector1x As Single = vertex2.x - vertex1.x
                    Dim vector1y As Single = vertex2.y - vertex1.y
                    Dim vector1z As Single = vertex2.z - vertex1.z

                    Dim vector2x As Single = vertex3.x - vertex1.x
                    Dim vector2y As Single = vertex3.y - vertex1.y
                    Dim vector2z As Single = vertex3.z - vertex1.z

                    ' Cross product of the edges vertex2−vertex1 and vertex3−vertex1: for (0,0,0),
                    ' (1,0,0), (0,1,0) the edges are (1,0,0) and (0,1,0), giving (0,0,1), so
                    ' swapping two vertices flips the normal.
                    Dim vectorNx As Single = (vector1y * vector2z) - (vector1z * vector2y)
                    Dim vectorNy As Single = (vector1z * vector2x) - (vector1x * vector2z)
                    Dim vectorNz As Single = (vector1x * vector2y) - (vector1y * vector2x)

                    Dim vectorN As Single = Math.Sqrt(vectorNx * vectorNx + vectorNy * vectorNy + vectorNz * vectorNz)
                    ' Collinear or coincident vertices give length 0, and the normal is then set
                    ' to zero instead of dividing by zero. Components are rounded to 3 decimals,
                    ' so the result can be slightly off unit length.
                    If vectorN > 0 Then
                        normal.nx = Math.Round(vectorNx / vectorN, 3)
                        normal.ny = Math.Round(vectorNy / vectorN, 3)
                        normal.nz = Math.Round(vectorNz / vectorN, 3)
                    Else
                        normal.nx = 0.0
                        normal.ny = 0.0
                        normal.nz = 0.0
                    End If
                End Sub

                ''' <summary>
                ''' One unindexed vertex: position, texture coordinates u and v, and the vertex
                ''' normal filled by meshPart.CalcVertexNormals.
                ''' </summary>
                Public Class MeshPoint
                    Public x As Single
                    Public y As Single
                    Public z As Single
                    Public u As Single
                    Public v As Single
                    Public nx As Single
                    Public ny As Single
                    Public nz As Single

                    Public Sub New()
                        x = 0.0
                        y = 0.0
                        z = 0.0
                        u = 0.0
                        v = 0.0
                        nx = 0.0
                        ny = 0.0
                        nz = 0.0
                    End Sub

                    Public Sub New(ByVal vertexX As Single, _
                                   ByVal vertexY As Single, _
                                   ByVal vertexZ As Single, _
                                   ByVal vertexU As Single, _
                                   ByVal vertexV As Single)
                        x = vertexX
                        y = vertexY
                        z = vertexZ
                        u = vertexU
                        v = vertexV
                        nx = 0.0
                        ny = 0.0
                        nz = 0.0
                    End Sub

                    Public Sub New(ByVal vertexX As Single, _
                                   ByVal vertexY As Single, _
                                   ByVal vertexZ As Single, _
                                   ByVal vertexU As Single, _
                                   ByVal vertexV As Single, _
                                   ByVal vertexNx As Single, _
                                   ByVal vertexNy As Single, _
                                   ByVal vertexNz As Single)
                        x = vertexX
                        y = vertexY
                        z = vertexZ
                        u = vertexU
                        v = vertexV
                        nx = vertexNx
                        ny = vertexNy
                        nz = vertexNz
                    End Sub

                    Public Function IsMatch(ByVal vertex As MeshPoint) As Boolean
                        ' Compares position only, with exact floating-point equality; u, v and the
                        ' normal are ignored, so vertices on a texture seam in one smoothing group
                        ' still share a normal.
                        Return x = vertex.x And y = vertex.y And z = vertex.z
                    End Function

                    Public Sub AddNormal(ByVal normal As MeshNormal)
                        ' Adds without scaling; the sum is unit length only after Normalise.
                        nx += normal.nx
                        ny += normal.ny
                        nz += normal.nz
                    End Sub

                    Public Sub Normalise()
                        Dim vectorN As Single = Math.Sqrt(nx * nx + ny * ny + nz * nz)
                        ' Same zero-length rule and 3-decimal rounding as CalcFaceNormal.
                        If vectorN > 0 Then
                            nx = Math.Round(nx / vectorN, 3)
                            ny = Math.Round(ny / vectorN, 3)
                            nz = Math.Round(nz / vectorN, 3)
                        Else
                            nx = 0.0
                            ny = 0.0
                            nz = 0.0
                        End If
                    End Sub

                End Class

                ''' <summary>
                ''' Per-triangle face normal, summed into vertex normals through
                ''' MeshPoint.AddNormal.
                ''' </summary>
                Public Class MeshNormal
                    Public nx As Single = 0.0
                    Public ny As Single = 0.0
                    Public nz As Single = 0.0
                End Class

            End Class

        End Class

    End Class

End Class
