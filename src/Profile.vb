' Reads, writes and resolves a nested profile made of materials, parts and detail levels, stored
' as tokenised text in which any block may name another block to inherit from. Every class derives
' from MstsParameter. readcontentfromstream walks child tokens up to the block's own closing token
' and hands each one by name to a field, and WriteContentToStream writes back only the children
' marked present, in a fixed order. Inheritance is a separate pass: InheritProfile hands the
' source profile's tables to InheritMaterials, InheritParts and InheritLods, which match entries
' by tag, obey drop markers, fill only the settings the target lacks and append copied vertex
' lists. Each level keeps a private fBuilt flag, and IsBuilt combines it with the presence of an
' inherits tag and with every child's IsBuilt. A source must therefore be fully resolved before
' anything can inherit from it, and a merge that has been done is not repeated.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports TsfConsole
Imports System.Math
Imports Microsoft.VisualBasic.Information
Imports Microsoft.VisualBasic

''' <summary>
''' Top-level profile block. Each child block is created empty when it is declared, so the reading,
''' writing and merging code can ask any child for IsNull without first testing it for Nothing.
''' </summary>
Public Class Profile
    Inherits MstsParameter

    ''' <summary>
    ''' The profile-level inherits tag. This class only checks whether the tag is present; nothing
    ''' here looks up its Ref string. While the tag is present, IsBuilt depends on fBuilt, which
    ''' InheritProfile sets.
    ''' </summary>
    Public Inherit As ProfileInherits = New ProfileInherits
    Public Protect As ProfileProtect = New ProfileProtect
    ''' <summary>
    ''' Title is the only child that WriteContentToStream writes without an IsNull test, and
    ''' ToString returns its string.
    ''' </summary>
    Public Title As ProfileTitle = New ProfileTitle
    Public Gauge As ProfileGauge = New ProfileGauge
    Public Description As ProfileDescription = New ProfileDescription
    Public Materials As ProfileMaterials = New ProfileMaterials
    Public Parts As ProfileParts = New ProfileParts
    Public Lods As ProfileDetailLevels = New ProfileDetailLevels
    ''' <summary>
    ''' Comment blocks met while reading, kept in the order they appeared in the stream.
    ''' </summary>
    Public Comments As List(Of MstsComment) = New List(Of MstsComment)

    ''' <summary>
    ''' Set only by InheritProfile, after it has merged from a built source. Once it is True, later
    ''' InheritProfile calls change nothing.
    ''' </summary>
    Private fBuilt As Boolean = False

    Sub New()
        ' The string passed to the base is the token name this block answers to. Every class below
        ' follows the same pattern with its own name.
        MyBase.New("profile")
    End Sub

    ''' <summary>
    ''' Shadows the base Copy. It builds a fresh profile, copies the inherits reference, description
    ''' and gauge strings as plain values, and asks the three tables for copies of their own. The
    ''' new profile's fBuilt starts False whatever the state of this one.
    ''' </summary>
    Public Shadows Function Copy() As Profile
        Dim newProfile As Profile = New Profile

        newProfile.Inherit = New ProfileInherits
        ' Only string values are moved into the copy's own MstsString objects, so later changes to
        ' one profile's strings do not reach the other.
        newProfile.Inherit.Ref.value = Inherit.Ref.value
        newProfile.Description.Description.value = Description.Description.value
        newProfile.Gauge.Gauge.value = Gauge.Gauge.value
        ' Each table builds its own copy; see ProfileMaterials.Copy, ProfileParts.Copy and
        ' ProfileDetailLevels.Copy for what those copies keep and what they share.
        newProfile.Materials = Materials.Copy
        newProfile.Parts = Parts.Copy
        newProfile.Lods = Lods.Copy
        Return newProfile
    End Function

    ''' <summary>
    ''' Returns the title string, so a profile shows its title wherever it is turned into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title.Title.value
    End Function

    ''' <summary>
    ''' Built means this profile's own inherits tag is absent or has been merged, and each of the
    ''' three tables also reports built. Example: no inherits tag and built materials, but one part
    ''' whose own inherits tag is still unmerged. The value starts True, Parts.IsBuilt is False, so
    ''' the result is False.
    ''' </summary>
    Public ReadOnly Property IsBuilt() As Boolean
        Get
            ' The local variable has the same name as the field. Me.fBuilt reads the field, and
            ' plain fBuilt below refers to the local.
            Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)

            ' need to check materials are built also, unless already false
            If Not (Materials.IsBuilt) Then
                fBuilt = False
            End If

            ' need to check parts are built also, unless already false
            If Not (Parts.IsBuilt) Then
                fBuilt = False
            End If

            ' need to check lods are built also, unless already false
            If Not (Lods.IsBuilt) Then
                fBuilt = False
            End If

            Return fBuilt
        End Get
    End Property

    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads child blocks one at a time until the profile's own closing token and routes each by
    ''' name to its field. Children may come in any order. A child that repeats, other than comment,
    ''' reads again into the same field object.
    ''' </summary>
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        ' IsAtEnd is given this block's token, so the loop stops at this block's closing and not
        ' at a nested block's closing.
        While Not stream.IsAtEnd(Me.Token)
            ' PeekStart yields the next child's opening token. The child's ReadFromStream receives
            ' that token and consumes the child's body.
            Dim newToken As MstsToken = stream.PeekStart
            Select Case newToken.Name
                Case "comment"
                    Dim newComment As New MstsComment
                    newComment.ReadFromStream(newToken, stream)
                    Comments.Add(newComment)

                Case "inherits"
                    Inherit.ReadFromStream(newToken, stream)

                Case "protect"
                    Protect.ReadFromStream(newToken, stream)

                Case "title"
                    Title.ReadFromStream(newToken, stream)

                ' These two labels are capitalised, unlike the others. They match the token names
                ' passed to the base by the ProfileDescription and ProfileGauge constructors.
                Case "Description"
                    Description.ReadFromStream(newToken, stream)

                Case "Gauge"
                    Gauge.ReadFromStream(newToken, stream)

                Case "materials"
                    Materials.ReadFromStream(newToken, stream)

                Case "parts"
                    Parts.ReadFromStream(newToken, stream)

                Case "detail_levels"
                    Lods.ReadFromStream(newToken, stream)

                ' Any name not listed is handed to ParserUnexpectedChild, and Exit Sub then leaves
                ' the loop, so no further children of this profile are read by this method.
                Case Else
                    Me.ParserUnexpectedChild(newToken, stream)
                    Exit Sub
            End Select
            ' Whitespace is skipped after each child so that the next IsAtEnd test and PeekStart
            ' start at a real token.
            stream.SkipWhiteSpace()
        End While
    End Sub

    ''' <summary>
    ''' Output order is fixed: inherits, protect, title, description, gauge, materials, parts,
    ''' detail levels. It does not follow the order in which the children were read. A table that a
    ''' drop emptied during merging is absent and is left out here.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
        If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)

        Title.WriteToStream(stream, indent)

        If Not (Description.IsNull) Then Description.WriteToStream(stream, indent)
        If Not (Gauge.IsNull) Then Gauge.WriteToStream(stream, indent)
        If Not (Materials.IsNull) Then Materials.WriteToStream(stream, indent)
        If Not (Parts.IsNull) Then Parts.WriteToStream(stream, indent)
        If Not (Lods.IsNull) Then Lods.WriteToStream(stream, indent)
    End Sub

    ''' <summary>
    ''' Merges the source profile's materials, parts and detail levels into this one. Title,
    ''' description, gauge and protect are not inherited, and nothing happens while the source
    ''' is unbuilt or once this profile has been merged.
    ''' </summary>
    Public Sub InheritProfile(ByVal sourceProfile As Profile)
        ' only inherit is source profile is built
        If (sourceProfile.IsBuilt And Not fBuilt) Then
            ' Each table call also tests its own source table's IsBuilt. Those tests already hold
            ' here, because sourceProfile.IsBuilt requires all three source tables to be built.
            Materials.InheritMaterials(sourceProfile.Materials)
            Parts.InheritParts(sourceProfile.Parts)
            Lods.InheritLods(sourceProfile.Lods)
            ' Set after the three merges, so from now on IsBuilt can report True once the tables
            ' do, and any later call, even with another source, is ignored.
            fBuilt = True
        End If
    End Sub

    ''' <summary>
    ''' A title block holding one string, read and written with ReadString and WriteString and no
    ''' nested blocks.
    ''' </summary>
    Public Class ProfileTitle
        Inherits MstsParameter

        Public Title As MstsString = New MstsString("Title", "")

        Sub New()
            MyBase.New("title")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Title)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Title)
        End Sub
    End Class

    ''' <summary>
    ''' Description block holding one string. Its token name is capitalised as "Description".
    ''' </summary>
    Public Class ProfileDescription
        Inherits MstsParameter

        Public Description As MstsString = New MstsString("Description", "")

        Sub New()
            MyBase.New("Description")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Description)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Description)
        End Sub
    End Class

    ''' <summary>
    ''' Gauge block holding one string, with the capitalised token name "Gauge".
    ''' </summary>
    Public Class ProfileGauge
        Inherits MstsParameter

        Public Gauge As MstsString = New MstsString("Gauge", "")

        Sub New()
            MyBase.New("Gauge")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Gauge)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Gauge)
        End Sub
    End Class

    ''' <summary>
    ''' The materials table: block-level inherits, protect and drop tags, plus a dictionary of
    ''' materials keyed by tag.
    ''' </summary>
    Public Class ProfileMaterials
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits
        Public Protect As ProfileProtect = New ProfileProtect
        Public Drop As ProfileDrop = New ProfileDrop
        ''' <summary>
        ''' Keyed by each material's tag. Dictionary.Add throws ArgumentException on a key it
        ''' already holds, so two material blocks with the same tag fail while the block is read.
        ''' </summary>
        Public Material As Dictionary(Of String, ProfileMaterial) = New Dictionary(Of String, ProfileMaterial)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        ''' <summary>
        ''' Set only by InheritMaterials. It is what lets IsBuilt turn True while this block has its
        ''' own inherits tag.
        ''' </summary>
        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("materials")
        End Sub

        ''' <summary>
        ''' Uses Token.Tag as the key, so a material whose tag is already in the table makes Add
        ''' throw.
        ''' </summary>
        Public Overloads Sub Add(ByVal newMaterial As ProfileMaterial)
            Material.Add(newMaterial.Token.Tag, newMaterial)
        End Sub

        ''' <summary>
        ''' Resets only the inherits tag and the dictionary. Protect, Drop, Comments and the merged
        ''' flag keep their current values.
        ''' </summary>
        Public Overloads Sub Clear()
            Inherit = New ProfileInherits
            Material = New Dictionary(Of String, ProfileMaterial)
        End Sub

        ''' <summary>
        ''' Copies each material through ProfileMaterial.Copy and keys it by the copy's tag. The
        ''' block-level inherits, protect and drop tags and the merged flag are not carried over, so
        ''' the copy's IsBuilt depends on its materials alone.
        ''' </summary>
        Public Function Copy() As ProfileMaterials
            Dim newProfileMaterials As ProfileMaterials = New ProfileMaterials()
            For Each thisMaterial As ProfileMaterial In Material.Values
                Dim newMaterial As ProfileMaterial = thisMaterial.Copy
                newProfileMaterials.Material.Add(newMaterial.Tag, newMaterial)
            Next
            Return newProfileMaterials
        End Function

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' As for parts and detail levels, this block's own inherits tag counts. While that tag
        ''' is present, IsBuilt stays false until InheritMaterials has run, even if every
        ''' material is built.
        ''' </summary>
        Public ReadOnly Property IsBuilt()
            Get
                ' Example: no inherits tag on the block, material "a" with no inherits tag, and
                ' material "b" whose inherits tag has not been merged. The value starts True, "a"
                ' leaves it True, "b" makes it False.
                Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)
                For Each thisMaterial As ProfileMaterial In Material.Values
                    If Not (thisMaterial.IsBuilt) Then fBuilt = False
                Next

                Return fBuilt
            End Get
        End Property

        ''' <summary>
        ''' Reads the same way as the profile: comments, inherits, protect, drop and any number of
        ''' material blocks. An unknown child ends reading.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "material"
                        Dim newMaterial As New ProfileMaterial
                        newMaterial.ReadFromStream(newToken, stream)
                        ' Keyed by the tag read from the material's own token. A repeated tag
                        ' throws before the next child is read.
                        Material.Add(newMaterial.Tag, newMaterial)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Writes inherits, protect and drop first, then each material in the dictionary's
        ''' enumeration order. Materials are written without an IsNull test.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            For Each thisMaterial As ProfileMaterial In Material.Values
                thisMaterial.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' Merges the source's materials into this block and marks it built. If the source is
        ''' not built, nothing happens and this block stays unbuilt, so sources must be resolved
        ''' first. A block already merged is not merged again.
        ''' </summary>
        Public Sub InheritMaterials(ByVal mats As ProfileMaterials)
            ' only inherit if source material is built
            If (mats.IsBuilt And Not fBuilt) Then
                ' A drop on this table itself skips merging altogether. The else branch then
                ' empties the table, so even local materials are removed.
                If (Drop.IsNull) Then
                    ' no drop, so inherit source materials
                    For Each mat In mats.Material.Values
                        ' Three outcomes per source material. Example: local {rail (with drop),
                        ' ballast} and source {rail, sleeper}. rail is removed, ballast is left
                        ' alone because the source has no such tag, and sleeper is added as a new
                        ' material. The result is {ballast, sleeper}.
                        If Material.ContainsKey(mat.Tag) Then
                            ' existing material - check for inheritance
                            ' this ensures loose ends are converted to part or lod facets if required
                            If (Material(mat.Tag).Drop.IsNull) Then
                                ' no drop, so inherit source material
                                Material(mat.Tag).InheritMaterial(mat)
                            Else
                                ' drop - so ignore this material
                                Material.Remove(mat.Tag)
                            End If
                        Else
                            ' not an existing material - check for inheritance
                            Dim newMaterial As New ProfileMaterial
                            ' The new material is marked present so it is written. Its tag is set
                            ' to the source tag before merging, and that tag is its key below.
                            newMaterial.SetPresent()
                            newMaterial.Token.Tag = mat.Tag
                            ' inherit source material
                            newMaterial.InheritMaterial(mat)
                            ' Keyed by the source tag, which cannot clash, because this branch
                            ' runs only when the key is missing.
                            Material.Add(mat.Tag, newMaterial)
                        End If
                    Next
                Else
                    ' material dropped from source so do not inherit
                    Material.Clear()
                End If

                ' set present if have material, absent if not
                If Material.Count > 0 Then
                    Me.SetPresent()
                Else
                    Me.SetAbsent()
                End If

                ' material is built
                fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The parts table. It has the same layout and merge rules as the materials table, holding
    ''' ProfilePart entries keyed by tag.
    ''' </summary>
    Public Class ProfileParts
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits
        Public Protect As ProfileProtect = New ProfileProtect
        Public Drop As ProfileDrop = New ProfileDrop
        Public Part As Dictionary(Of String, ProfilePart) = New Dictionary(Of String, ProfilePart)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        ''' <summary>
        ''' Set only by InheritParts.
        ''' </summary>
        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("parts")
        End Sub

        Public Overloads Sub Add(ByVal newPart As ProfilePart)
            ' Keyed by Token.Tag turned into a string. A repeated tag makes Dictionary.Add throw.
            Part.Add(newPart.Token.Tag.ToString, newPart)
        End Sub

        ''' <summary>
        ''' Each part is copied through ProfilePart.Copy. That copy shares its extrusion, end shape
        ''' and array objects with the original. The block-level tags and the merged flag are not
        ''' carried over.
        ''' </summary>
        Public Function Copy() As ProfileParts
            Dim newProfileParts As New ProfileParts
            For Each thisPart As ProfilePart In Part.Values
                Dim newPart As ProfilePart = thisPart.Copy
                newProfileParts.Part.Add(newPart.Tag, newPart)
            Next
            Return newProfileParts
        End Function

        ''' <summary>
        ''' Default property, so parts("name") tests whether a part with that tag exists. It has no
        ''' As clause and returns an Object holding the Boolean. The dictionary's default comparer
        ''' makes the test case-sensitive.
        ''' </summary>
        Public Default ReadOnly Property Exists(ByVal part_name As String)
            Get
                Return Part.ContainsKey(part_name)
            End Get
        End Property

        ''' <summary>
        ''' True when every part is built and this block's own inherits tag, if any, has been
        ''' merged by InheritParts. An empty table with no inherits tag counts as built.
        ''' </summary>
        Public ReadOnly Property IsBuilt() As Boolean
            Get
                ' Example: block without inherits tag holding parts "p1" and "p2", where only "p2"
                ' is unbuilt. The value starts True and becomes False at "p2".
                Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)
                For Each thisPart As ProfilePart In Part.Values
                    If Not (thisPart.IsBuilt) Then fBuilt = False
                Next

                Return fBuilt
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reads comments, inherits, protect, drop and part blocks. Each part is keyed by its tag,
        ''' so a repeated tag throws.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "part"
                        Dim newPart As New ProfilePart
                        newPart.ReadFromStream(newToken, stream)
                        Part.Add(newPart.Tag, newPart)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Block-level tags are written first, then every part in dictionary order, each without an
        ''' IsNull test.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)

            For Each thisPart As ProfilePart In Part.Values
                thisPart.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' Merges the source's parts and marks this block merged, as InheritMaterials does. It
        ''' does nothing while the source is unbuilt or once this block has been merged.
        ''' </summary>
        Public Sub InheritParts(ByVal parts As ProfileParts)
            ' only inherit if source parts is built
            If (parts.IsBuilt And Not fBuilt) Then
                ' A drop on the table skips all source parts, and the else branch empties the
                ' local table as well.
                If (Drop.IsNull) Then
                    ' no drop, so inherit source parts
                    For Each prt In parts.Part.Values
                        ' Example: local {frame, rail (with drop)} and source {rail, edge}. rail
                        ' is removed, frame is kept unchanged, and edge is added through
                        ' InheritPart. The result is {frame, edge}.
                        If Part.ContainsKey(prt.Tag) Then
                            ' existing part - check for inheritance
                            ' this ensures loose ends are converted to lod facets if required
                            If (Part(prt.Tag).Drop.IsNull) Then
                                ' no drop, so inherit source part
                                Part(prt.Tag).InheritPart(prt)
                            Else
                                ' drop - so ignore this part
                                Part.Remove(prt.Tag)
                            End If
                        Else
                            ' not an existing part so inherit whole part
                            Dim newPart As New ProfilePart
                            ' The tag is set before merging so that the new part is keyed and
                            ' written under the source's tag.
                            newPart.Token.Tag = prt.Tag
                            newPart.SetPresent()
                            ' inherit source part
                            newPart.InheritPart(prt)
                            Part.Add(prt.Tag, newPart)
                        End If
                    Next
                Else
                    ' part dropped from source so do not inherit
                    Part.Clear()
                End If

                ' set present if have part, absent if not
                If Part.Count > 0 Then
                    Me.SetPresent()
                Else
                    Me.SetAbsent()
                End If

                ' parts are built
                fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One named material. Each setting is a separate block that is either present or absent, and
    ''' only present settings are written. IsBuilt looks only at the material's own inherits tag.
    ''' </summary>
    Public Class ProfileMaterial
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        Public Image As MaterialImage = New MaterialImage()
        Public Shader As MaterialShader = New MaterialShader()
        Public Filter As MaterialFilter = New MaterialFilter()
        Public Lighting As MaterialLighting = New MaterialLighting()
        Public MipMapLodBias As MaterialMipMapLodBias = New MaterialMipMapLodBias()
        Public AlphaTestMode As MaterialAlphaTestMode = New MaterialAlphaTestMode()
        Public ZbufferMode As MaterialZBuffer = New MaterialZBuffer()
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        ''' <summary>
        ''' Set by InheritMaterial whenever its source is built.
        ''' </summary>
        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("material")
        End Sub

        ''' <summary>
        ''' True when the material has no inherits tag or has been merged. Declared without an As
        ''' clause, so it is typed Object.
        ''' </summary>
        Public ReadOnly Property IsBuilt()
            Get
                Return (Inherit.IsNull Or Me.fBuilt)
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Token names differ from field names: shader_name goes to Shader, texture_filter_name to
        ''' Filter, mipmaplodbias to MipMapLodBias, alpha_test_mode to AlphaTestMode and
        ''' zbuffer_mode to ZbufferMode.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "image"
                        Image.ReadFromStream(newToken, stream)

                    Case "shader_name"
                        Shader.ReadFromStream(newToken, stream)

                    Case "texture_filter_name"
                        Filter.ReadFromStream(newToken, stream)

                    Case "lighting"
                        Lighting.ReadFromStream(newToken, stream)

                    Case "mipmaplodbias"
                        MipMapLodBias.ReadFromStream(newToken, stream)

                    Case "alpha_test_mode"
                        AlphaTestMode.ReadFromStream(newToken, stream)

                    Case "zbuffer_mode"
                        ZbufferMode.ReadFromStream(newToken, stream)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Fixed write order: inherits, protect, drop, image, shader, filter, lighting, mipmap
        ''' bias, alpha test, z-buffer. The read order does not matter.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            If Not (Image.IsNull) Then Image.WriteToStream(stream, indent)
            If Not (Shader.IsNull) Then Shader.WriteToStream(stream, indent)
            If Not (Filter.IsNull) Then Filter.WriteToStream(stream, indent)
            If Not (Lighting.IsNull) Then Lighting.WriteToStream(stream, indent)
            If Not (MipMapLodBias.IsNull) Then MipMapLodBias.WriteToStream(stream, indent)
            If Not (AlphaTestMode.IsNull) Then AlphaTestMode.WriteToStream(stream, indent)
            If Not (ZbufferMode.IsNull) Then ZbufferMode.WriteToStream(stream, indent)
        End Sub

        ''' <summary>
        ''' The copy gets this material's tag and its own MaterialImage holding the same image name.
        ''' Shader through ZbufferMode are assigned as references, so the copy and this material
        ''' share those setting objects, and a change made through one is seen through the other.
        ''' </summary>
        Public Function Copy() As ProfileMaterial
            Dim newMaterial As ProfileMaterial = New ProfileMaterial
            newMaterial.Token.Tag = Tag
            If Not (Image.IsNull) Then
                newMaterial.Image.ImageName.value = Image.ImageName.value
            End If
            If Not (Shader.IsNull) Then newMaterial.Shader = Shader
            If Not (Filter.IsNull) Then newMaterial.Filter = Filter
            If Not (Lighting.IsNull) Then newMaterial.Lighting = Lighting
            If Not (MipMapLodBias.IsNull) Then newMaterial.MipMapLodBias = MipMapLodBias
            If Not (AlphaTestMode.IsNull) Then newMaterial.AlphaTestMode = AlphaTestMode
            If Not (ZbufferMode.IsNull) Then newMaterial.ZbufferMode = ZbufferMode
            Return newMaterial
        End Function

        ''' <summary>
        ''' Unlike the table-level merges, there is no check on whether this material was already
        ''' merged. A second call finds every setting it filled already present, so only the flag is
        ''' set again.
        ''' </summary>
        Public Sub InheritMaterial(ByVal sourceMaterial As ProfileMaterial)
            ' only inherit if source material is built
            If (sourceMaterial.IsBuilt) Then

                ' The source's setting object is taken as a reference, not copied, whether or not
                ' the source has that setting present. SetPresent is then called on that one
                ' shared object. The same happens for each setting below.
                If (Image.IsNull) Then
                    Me.Image = sourceMaterial.Image
                    Me.Image.SetPresent()
                End If

                If (Shader.IsNull) Then
                    Me.Shader = sourceMaterial.Shader
                    Me.Shader.SetPresent()
                End If

                If (Filter.IsNull) Then
                    Me.Filter = sourceMaterial.Filter
                    Me.Filter.SetPresent()
                End If

                If (Lighting.IsNull) Then
                    Me.Lighting = sourceMaterial.Lighting
                    Me.Lighting.SetPresent()
                End If

                If (MipMapLodBias.IsNull) Then
                    Me.MipMapLodBias = sourceMaterial.MipMapLodBias
                    Me.MipMapLodBias.SetPresent()
                End If

                If (AlphaTestMode.IsNull) Then
                    Me.AlphaTestMode = sourceMaterial.AlphaTestMode
                    Me.AlphaTestMode.SetPresent()
                End If

                If (ZbufferMode.IsNull) Then
                    Me.ZbufferMode = sourceMaterial.ZbufferMode
                    Me.ZbufferMode.SetPresent()
                End If

                ' material is built
                Me.fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Image block holding the image name string.
    ''' </summary>
    Public Class MaterialImage
        Inherits MstsParameter

        Public ImageName As MstsString = New MstsString("Name", "")

        Sub New()
            MyBase.New("image")
        End Sub

        ''' <summary>
        ''' Setting Value stores the name and marks the block present. Assigning ImageName.value
        ''' directly stores the name without marking it.
        ''' </summary>
        Public Property Value As String
            Get
                Return ImageName.value
            End Get
            Set(image_name As String)
                ImageName.value = image_name
                SetPresent()
            End Set
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(ImageName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(ImageName)
        End Sub
    End Class

    ''' <summary>
    ''' Shader block holding a shader name. Its Value setter also marks the block present.
    ''' </summary>
    Public Class MaterialShader
        Inherits MstsParameter

        Public ShaderName As MstsString = New MstsString("Shader", "")

        Sub New()
            MyBase.New("shader_name")
        End Sub

        Public Property Value As String
            Get
                Return ShaderName.value
            End Get
            Set(shader As String)
                ShaderName.value = shader
                SetPresent()
            End Set
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(ShaderName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(ShaderName)
        End Sub
    End Class

    ''' <summary>
    ''' Texture filter block holding a filter name. Setting Value marks it present.
    ''' </summary>
    Public Class MaterialFilter
        Inherits MstsParameter

        Public FilterName As MstsString = New MstsString("Filter", "")

        Sub New()
            MyBase.New("texture_filter_name")
        End Sub

        Public Property Value As String
            Get
                Return FilterName.value
            End Get
            Set(filter As String)
                FilterName.value = filter
                SetPresent()
            End Set
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(FilterName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(FilterName)
        End Sub
    End Class

    ''' <summary>
    ''' Lighting block holding a mode name. ToInt turns that name into a number code.
    ''' </summary>
    Public Class MaterialLighting
        Inherits MstsParameter

        Public LightingMode As MstsString = New MstsString("Mode", "")

        Sub New()
            MyBase.New("lighting")
        End Sub

        Public Property Value As String
            Get
                Return LightingMode.value
            End Get
            Set(lighting_mode As String)
                LightingMode.value = lighting_mode
                SetPresent()
            End Set
        End Property

        ''' <summary>
        ''' Matches the lower-cased mode name. Example: "OptFullBright" becomes "optfullbright",
        ''' which gives -8. Any name not listed, the empty default included, keeps the starting
        ''' value -1.
        ''' </summary>
        Public ReadOnly Property ToInt() As Integer
            Get
                Dim result As Integer = -1
                Select Case LCase(LightingMode.value)
                    Case "optspecular0"
                        result = -5
                    Case "optspecular25"
                        result = -6
                    Case "optspecular750"
                        result = -7
                    Case "optfullbright"
                        result = -8
                    Case "cruciform"
                        result = -9
                    Case "cruciformlong"
                        result = -10
                    Case "opthalfbright"
                        result = -11
                    Case "darkshade"
                        result = -12
                End Select
                Return result
            End Get
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(LightingMode)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(LightingMode)
        End Sub
    End Class

    ''' <summary>
    ''' Mipmap level bias block holding one float. Value is typed String, so reading and writing it
    ''' converts between text and the float's value.
    ''' </summary>
    Public Class MaterialMipMapLodBias
        Inherits MstsParameter

        Public Bias As MstsFloat = New MstsFloat("Bias", 0.0)

        Sub New()
            MyBase.New("mipmaplodbias")
        End Sub

        Public Property Value As String
            Get
                Return Bias.value
            End Get
            Set(mip_map_lod_bias As String)
                Bias.value = mip_map_lod_bias
                SetPresent()
            End Set
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            ' The bias is reset through the Value setter with the text "0".
            Value = "0"
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Bias)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Bias)
        End Sub
    End Class

    ''' <summary>
    ''' Alpha test block holding a mode name. ToUint turns that name into a number code.
    ''' </summary>
    Public Class MaterialAlphaTestMode
        Inherits MstsParameter

        Public Mode As MstsString = New MstsString("mode", "")

        Sub New()
            MyBase.New("alpha_test_mode")
        End Sub

        Public Property Value As String
            Get
                Return Mode.value
            End Get
            Set(alpha_test_mode As String)
                Mode.value = alpha_test_mode
                SetPresent()
            End Set
        End Property

        ''' <summary>
        ''' Declared without an As clause, so it is typed Object holding a UInteger. "trans" in any
        ''' letter case gives 1; every other name, the empty default included, gives 0.
        ''' </summary>
        Public ReadOnly Property ToUint
            Get
                Dim result As UInteger = 0
                Select Case LCase(Mode.value)
                    Case "trans"
                        result = 1
                End Select
                Return result
            End Get
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Mode)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Mode)
        End Sub
    End Class

    ''' <summary>
    ''' Z-buffer mode block holding a mode name. ToUint turns that name into a number code.
    ''' </summary>
    Public Class MaterialZBuffer
        Inherits MstsParameter

        Public Mode As MstsString = New MstsString("Mode", "")

        Sub New()
            MyBase.New("zbuffer_mode")
        End Sub

        Public Property Value As String
            Get
                Return Mode.value
            End Get
            Set(zbuffer_mode As String)
                Mode.value = zbuffer_mode
                SetPresent()
            End Set
        End Property

        ''' <summary>
        ''' The starting value is 1, so an empty or unlisted mode yields 1. Example: "Write" is
        ''' lower-cased to "write" and gives 2; "none" gives 0, and "test" gives 3.
        ''' </summary>
        Public ReadOnly Property ToUint As UInteger
            Get
                Dim result As UInteger = 1
                Select Case LCase(Mode.value)
                    Case "none"
                        result = 0
                    Case "write"
                        result = 2
                    Case "test"
                        result = 3
                End Select
                Return result
            End Get
        End Property

        Public Overloads Sub Clear()
            SetAbsent()
            Value = ""
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Mode)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Mode)
        End Sub
    End Class

    ''' <summary>
    ''' One named part, holding three tables keyed by tag: extrusions, end shapes and shape arrays.
    ''' Each of them can inherit separately.
    ''' </summary>
    Public Class ProfilePart
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        ''' <summary>
        ''' Keyed by tag. A repeated extrusion tag, whether read or added, throws from
        ''' Dictionary.Add.
        ''' </summary>
        Public Extrusion As Dictionary(Of String, PartExtrusion) = New Dictionary(Of String, PartExtrusion)
        Public EndShape As Dictionary(Of String, PartEndShape) = New Dictionary(Of String, PartEndShape)
        Public Array As Dictionary(Of String, PartArray) = New Dictionary(Of String, PartArray)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        ''' <summary>
        ''' Set by InheritPart once its source part is built.
        ''' </summary>
        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("part")
        End Sub

        ''' <summary>
        ''' Adds only extrusions, keyed by Token.Tag. End shapes and arrays go straight into their
        ''' dictionaries.
        ''' </summary>
        Public Overloads Sub Add(ByVal newExtrusion As PartExtrusion)
            Extrusion.Add(newExtrusion.Token.Tag, newExtrusion)
        End Sub

        ''' <summary>
        ''' True only when every extrusion, end shape and array is built, and the part's own
        ''' inherits tag, if any, has been merged from a built source.
        ''' </summary>
        Public ReadOnly Property IsBuilt() As Boolean
            Get
                ' Example: no inherits tag, two built extrusions, and an end shape whose inherits
                ' tag is unmerged. The value starts True, the extrusions leave it True, and the
                ' end shape makes it False.
                Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)
                For Each thisExtrusion As PartExtrusion In Extrusion.Values
                    If Not (thisExtrusion.IsBuilt) Then fBuilt = False
                Next

                For Each thisEndShape As PartEndShape In EndShape.Values
                    If Not (thisEndShape.IsBuilt) Then fBuilt = False
                Next

                For Each thisArray As PartArray In Array.Values
                    If Not (thisArray.IsBuilt) Then fBuilt = False
                Next

                Return fBuilt
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Token names map as follows: end_shape to EndShape and shape_array to Array. Each entry
        ''' is keyed by its own tag.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "extrusion"
                        Dim newExtrusion As New PartExtrusion
                        newExtrusion.ReadFromStream(newToken, stream)
                        Extrusion.Add(newExtrusion.Tag, newExtrusion)

                    Case "end_shape"
                        Dim newEndShape As New PartEndShape
                        newEndShape.ReadFromStream(newToken, stream)
                        EndShape.Add(newEndShape.Tag, newEndShape)

                    Case "shape_array"
                        Dim newArray As New PartArray
                        newArray.ReadFromStream(newToken, stream)
                        Array.Add(newArray.Tag, newArray)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' The new part gets the same tag, and the very same extrusion, end shape and array objects
        ''' are added to its tables, so edits to a child show in both parts. The inherits, protect
        ''' and drop tags are not carried over.
        ''' </summary>
        Public Function Copy() As ProfilePart
            Dim newPart As ProfilePart = New ProfilePart
            Dim thisExtrusion As PartExtrusion
            Dim thisEndShape As PartEndShape

            newPart.Token.Tag = Me.Tag
            For Each thisExtrusion In Extrusion.Values
                newPart.Extrusion.Add(thisExtrusion.Tag, thisExtrusion)
            Next
            For Each thisEndShape In EndShape.Values
                newPart.EndShape.Add(thisEndShape.Tag, thisEndShape)
            Next
            For Each thisArray As PartArray In Array.Values
                newPart.Array.Add(thisArray.Tag, thisArray)
            Next
            Return newPart
        End Function

        ''' <summary>
        ''' Children are grouped by kind in the output, all extrusions then end shapes then arrays,
        ''' even if they were interleaved in the input.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            For Each thisExtrusion In Extrusion.Values
                thisExtrusion.WriteToStream(stream, indent)
            Next
            For Each thisEndShape In EndShape.Values
                thisEndShape.WriteToStream(stream, indent)
            Next
            For Each thisArray In Array.Values
                thisArray.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' There is no built check here. Each extrusion, end shape and array checks its own
        ''' source element, so a part can end up only partly merged until those sources are
        ''' built, and it counts as merged only once its source part is built.
        ''' </summary>
        Public Sub InheritPart(ByVal prt As ProfilePart)
            Dim thisExtrusion As PartExtrusion
            Dim newExtrusion As PartExtrusion
            Dim thisEndShape As PartEndShape
            Dim newEndShape As PartEndShape

            If (Drop.IsNull) Then
                ' not dropped so inherit everything
                For Each thisExtrusion In prt.Extrusion.Values
                    ' Example: local extrusion "left", source extrusions "left" and "right".
                    ' "left" is merged in place, and "right" is created new and filled from the
                    ' source. A local extrusion that has its own drop stays in the table. Its
                    ' InheritExtrusion takes nothing but still marks it merged.
                    If Extrusion.ContainsKey(thisExtrusion.Tag) Then
                        ' existing extrusion - check for loose-end elements to inherit
                        Extrusion(thisExtrusion.Tag).InheritExtrusion(thisExtrusion)
                    Else
                        ' no existing extrusion so inherit whole extrusion
                        newExtrusion = New PartExtrusion
                        ' The tag is set and the block marked present before merging, so the new
                        ' extrusion is keyed and written under the source's tag.
                        newExtrusion.Token.Tag = thisExtrusion.Tag
                        ' set extrusion present
                        newExtrusion.SetPresent()
                        ' inherit extrusion
                        newExtrusion.InheritExtrusion(thisExtrusion)
                        Extrusion.Add(newExtrusion.Tag, newExtrusion)
                    End If
                Next

                For Each thisEndShape In prt.EndShape.Values
                    If EndShape.ContainsKey(thisEndShape.Tag) Then
                        ' existing end shape - check for loose-end elements to inherit
                        EndShape(thisEndShape.Tag).InheritEndShape(thisEndShape)
                    Else
                        ' no existing end shape so inherit whole end shape
                        newEndShape = New PartEndShape
                        ' The new end shape takes the source's tag before it is merged and keyed.
                        newEndShape.Token.Tag = thisEndShape.Tag
                        ' set end shape present
                        newEndShape.SetPresent()
                        ' inherit end shape
                        newEndShape.InheritEndShape(thisEndShape)
                        EndShape.Add(newEndShape.Tag, newEndShape)
                    End If
                Next

                For Each thisArray As PartArray In prt.Array.Values
                    If Array.ContainsKey(thisArray.Tag) Then
                        ' existing shape array - check for loose-end elements to inherit
                        Array(thisArray.Tag).InheritArray(thisArray)
                    Else
                        ' no existing shape array so inherit whole shape array
                        Dim newArray As New PartArray
                        ' The new array takes the source's tag before it is merged and keyed.
                        newArray.Token.Tag = thisArray.Tag
                        ' set shape array present
                        newArray.SetPresent()
                        ' inherit shape array
                        newArray.InheritArray(thisArray)
                        Array.Add(thisArray.Tag, newArray)
                    End If
                Next
            Else
                ' part dropped from source so do not inherit anything
                Extrusion.Clear()
                EndShape.Clear()
                Array.Clear()
            End If
            ' Marked merged only if the source part is fully built. Example: a source extrusion
            ' with an unmerged inherits tag leaves the flag False, so a part with its own inherits
            ' tag stays unbuilt until a later call.
            If (prt.IsBuilt) Then fBuilt = True
        End Sub
    End Class

    ''' <summary>
    ''' Inherits block holding one reference string. Every level in this file tests its presence
    ''' through IsNull.
    ''' </summary>
    Public Class ProfileInherits
        Inherits MstsParameter

        Public Ref As MstsString = New MstsString("Ref", "")

        Sub New()
            MyBase.New("inherits")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Ref)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Ref)
        End Sub
    End Class

    ''' <summary>
    ''' Protect block whose single number is optional.
    ''' </summary>
    Public Class ProfileProtect
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("protect")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The number is read only if something comes before the block's closing token. It is
            ' written only when not null, so an empty protect block is written back empty.
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One extrusion of a part: scalar settings, an optional clear_vertices marker and any number
    ''' of vertex lists, kept in the order they were read.
    ''' </summary>
    Public Class PartExtrusion
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        Public Material As PartMaterial = New PartMaterial()
        Public MinSegLength As PartMinSegLength = New PartMinSegLength()
        Public MaxSegLength As PartMaxSegLength = New PartMaxSegLength()
        Public MinSegAngle As PartMinSegAngle = New PartMinSegAngle()
        Public SmoothGroup As PartSmoothGroup = New PartSmoothGroup()
        ''' <summary>
        ''' Every vertices block read is appended, and InheritExtrusion may append copies from the
        ''' source after them.
        ''' </summary>
        Public Vertices As List(Of PartVertices) = New List(Of PartVertices)
        Public UScale As PartUscale
        Public VScale As PartVscale
        Public ClearVertices As PartClearVertices
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("extrusion")
            UScale = New PartUscale()
            VScale = New PartVscale()
            ClearVertices = New PartClearVertices()
        End Sub

        ''' <summary>
        ''' True when there is no inherits tag, or when InheritExtrusion has run against a built
        ''' source.
        ''' </summary>
        Public ReadOnly Property IsBuilt() As Boolean
            Get
                Return (Inherit.IsNull Or Me.fBuilt)
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Token names differ from field names: u_scale, v_scale, min_seg_len, max_seg_len and
        ''' min_seg_angle. Repeated vertices blocks are all kept.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "material"
                        Material.ReadFromStream(newToken, stream)

                    Case "u_scale"
                        UScale.ReadFromStream(newToken, stream)

                    Case "v_scale"
                        VScale.ReadFromStream(newToken, stream)

                    Case "min_seg_len"
                        MinSegLength.ReadFromStream(newToken, stream)

                    Case "max_seg_len"
                        MaxSegLength.ReadFromStream(newToken, stream)

                    Case "min_seg_angle"
                        MinSegAngle.ReadFromStream(newToken, stream)

                    Case "smooth_group"
                        SmoothGroup.ReadFromStream(newToken, stream)

                    Case "clear_vertices"
                        ClearVertices.ReadFromStream(newToken, stream)

                    Case "vertices"
                        Dim newVertices As New PartVertices
                        newVertices.ReadFromStream(newToken, stream)
                        Vertices.Add(newVertices)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Scalar settings are written first, then clear_vertices, then every vertex list in order.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            If Not (Material.IsNull) Then Material.WriteToStream(stream, indent)
            If Not (UScale.IsNull) Then UScale.WriteToStream(stream, indent)
            If Not (VScale.IsNull) Then VScale.WriteToStream(stream, indent)
            If Not (MinSegLength.IsNull) Then MinSegLength.WriteToStream(stream, indent)
            If Not (MaxSegLength.IsNull) Then MaxSegLength.WriteToStream(stream, indent)
            If Not (MinSegAngle.IsNull) Then MinSegAngle.WriteToStream(stream, indent)
            If Not (SmoothGroup.IsNull) Then SmoothGroup.WriteToStream(stream, indent)
            If Not (ClearVertices.IsNull) Then ClearVertices.WriteToStream(stream, indent)
            For Each thisVertices In Vertices
                thisVertices.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' Fills every absent setting from the source and appends its vertex lists. It does
        ''' nothing until the source extrusion is built, so sources must be resolved first, and
        ''' nothing once this extrusion has been merged.
        ''' </summary>
        Public Sub InheritExtrusion(ByVal ext As PartExtrusion)
            Dim thisVertices As PartVertices
            Dim newVertices As PartVertices

            ' The guard makes the merge happen once. It waits for the source extrusion to be
            ' built.
            If (ext.IsBuilt And Not fBuilt) Then
                If (Drop.IsNull) Then
                    ' not dropped so inherit everything not already present
                    If (Material.IsNull) Then
                        Me.Material.MatName.value = ext.Material.MatName.value
                        Me.Material.SetPresent()
                    End If

                    If (UScale.IsNull) Then
                        Me.UScale.Length.value = ext.UScale.Length.value
                        Me.UScale.SetPresent()
                    End If

                    If (VScale.IsNull) Then
                        Me.VScale.Length.value = ext.VScale.Length.value
                        Me.VScale.SetPresent()
                    End If

                    If (MinSegLength.IsNull) Then
                        Me.MinSegLength.Length.value = ext.MinSegLength.Length.value
                        Me.MinSegLength.SetPresent()
                    End If

                    If (MaxSegLength.IsNull) Then
                        Me.MaxSegLength.Length.value = ext.MaxSegLength.Length.value
                        Me.MaxSegLength.SetPresent()
                    End If

                    If (MinSegAngle.IsNull) Then
                        Me.MinSegAngle.Angle.value = ext.MinSegAngle.Angle.value
                        Me.MinSegAngle.SetPresent()
                    End If

                    If (SmoothGroup.IsNull) Then
                        Me.SmoothGroup.Group.value = ext.SmoothGroup.Group.value
                        Me.SmoothGroup.SetPresent()
                    End If

                    ' A clear_vertices marker on this extrusion blocks every source vertex list,
                    ' so only the local lists remain.
                    If (ClearVertices.IsNull) Then
                        ' vertices
                        For Each thisVertices In ext.Vertices
                            newVertices = New PartVertices
                            newVertices.SetPresent()
                            For Each thisVertex In thisVertices.Vertex
                                ' Each vertex is rebuilt from its coordinates, so later changes to
                                ' the source's vertices do not reach this copy.
                                Dim newVertex As New PartVertex(thisVertex.X, thisVertex.Y, thisVertex.U, thisVertex.V)
                                newVertices.Vertex.Add(newVertex)
                            Next
                            ' Inherited lists are appended after the local ones. Example: one
                            ' local vertices block plus two in the source gives three, local
                            ' first.
                            Me.Vertices.Add(newVertices)
                        Next
                    End If
                Else
                    ' nothing inherited so do nothing
                End If

                ' extrusion is built
                fBuilt = True
            End If
        End Sub

        ''' <summary>
        ''' Nested inside PartExtrusion, so other code names it PartExtrusion.PartUscale. It holds
        ''' one length float.
        ''' </summary>
        Public Class PartUscale
            Inherits MstsParameter

            Public Length As MstsFloat = New MstsFloat("Length", 0.0)

            Sub New()
                MyBase.New("u_scale")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(Length)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(Length)
            End Sub
        End Class

        ''' <summary>
        ''' Nested like PartUscale; holds the V scale length.
        ''' </summary>
        Public Class PartVscale
            Inherits MstsParameter

            Public Length As MstsFloat = New MstsFloat("Length", 0.0)

            Sub New()
                MyBase.New("v_scale")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(Length)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(Length)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Marker block used by extrusions, end shapes and arrays. Its presence alone is what the three
    ''' Inherit methods test before they skip source vertices.
    ''' </summary>
    Public Class PartClearVertices
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("clear_vertices")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        ''' <summary>
        ''' Written with WriteEmptyUint, unlike the other optional-number markers, which use
        ''' WriteUint.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteEmptyUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One end shape of a part: material, four presence flags, smooth group, an optional
    ''' clear_vertices marker and lists of 3D vertices.
    ''' </summary>
    Public Class PartEndShape
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        Public Material As PartMaterial = New PartMaterial()
        Public AtStart As PartAtStart = New PartAtStart()
        Public AtEnd As PartAtEnd = New PartAtEnd()
        Public MirrorX As PartMirrorX = New PartMirrorX()
        Public MirrorZ As PartMirrorZ = New PartMirrorZ()
        Public SmoothGroup As PartSmoothGroup = New PartSmoothGroup()
        Public ClearVertices As PartClearVertices = New PartClearVertices()
        ''' <summary>
        ''' Each list holds EndShapeVertex items with X, Y and Z, so end shapes keep depth that
        ''' extrusion vertices do not.
        ''' </summary>
        Public Vertices As List(Of EndShapeVertices) = New List(Of EndShapeVertices)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("end_shape")
        End Sub

        ''' <summary>
        ''' True when there is no inherits tag or after InheritEndShape has merged from a built
        ''' source.
        ''' </summary>
        Public ReadOnly Property IsBuilt() As Boolean
            Get
                Return (Inherit.IsNull Or Me.fBuilt)
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reads at_start, at_end, mirror_x and mirror_z as flag blocks, together with the
        ''' material, smooth group and vertex lists.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "material"
                        Material.ReadFromStream(newToken, stream)

                    Case "at_start"
                        AtStart.ReadFromStream(newToken, stream)

                    Case "at_end"
                        AtEnd.ReadFromStream(newToken, stream)

                    Case "mirror_x"
                        MirrorX.ReadFromStream(newToken, stream)

                    Case "mirror_z"
                        MirrorZ.ReadFromStream(newToken, stream)

                    Case "smooth_group"
                        SmoothGroup.ReadFromStream(newToken, stream)

                    Case "clear_vertices"
                        ClearVertices.ReadFromStream(newToken, stream)

                    Case "vertices"
                        Dim newVertices As New EndShapeVertices
                        newVertices.ReadFromStream(newToken, stream)
                        Vertices.Add(newVertices)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Fixed write order: tags, material, the four flags, smooth group, clear marker, then
        ''' vertex lists.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            If Not (Material.IsNull) Then Material.WriteToStream(stream, indent)
            If Not (AtStart.IsNull) Then AtStart.WriteToStream(stream, indent)
            If Not (AtEnd.IsNull) Then AtEnd.WriteToStream(stream, indent)
            If Not (MirrorX.IsNull) Then MirrorX.WriteToStream(stream, indent)
            If Not (MirrorZ.IsNull) Then MirrorZ.WriteToStream(stream, indent)
            If Not (SmoothGroup.IsNull) Then SmoothGroup.WriteToStream(stream, indent)
            If Not (ClearVertices.IsNull) Then ClearVertices.WriteToStream(stream, indent)
            For Each thisVertices In Vertices
                thisVertices.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' Merges once, when the source end shape is built. A drop on this end shape marks it
        ''' merged without taking anything.
        ''' </summary>
        Public Sub InheritEndShape(ByVal es As PartEndShape)
            Dim thisVertices As EndShapeVertices
            Dim newVertices As EndShapeVertices

            If (es.IsBuilt And Not fBuilt) Then
                If (Drop.IsNull) Then
                    ' not dropped so inherit everything
                    If (Material.IsNull) Then
                        ' The material name is copied as a value, so this end shape keeps its own
                        ' PartMaterial.
                        Me.Material.MatName.value = es.Material.MatName.value
                        Me.Material.SetPresent()
                    End If

                    ' Unlike material and smooth group, which are filled whenever they are absent
                    ' here, each flag is set only when the source has it. Only presence is taken,
                    ' not the source's number, so the flag is written empty.
                    If AtStart.IsNull And Not es.AtStart.IsNull Then
                        Me.AtStart.SetPresent()
                    End If

                    If AtEnd.IsNull And Not es.AtEnd.IsNull Then
                        Me.AtEnd.SetPresent()
                    End If

                    If MirrorX.IsNull And Not es.MirrorX.IsNull Then
                        Me.MirrorX.SetPresent()
                    End If

                    If MirrorZ.IsNull And Not es.MirrorZ.IsNull Then
                        Me.MirrorZ.SetPresent()
                    End If

                    If (SmoothGroup.IsNull) Then
                        Me.SmoothGroup.Group.value = es.SmoothGroup.Group.value
                        Me.SmoothGroup.SetPresent()
                    End If

                    If (ClearVertices.IsNull) Then
                        ' vertices
                        For Each thisVertices In es.Vertices
                            newVertices = New EndShapeVertices
                            newVertices.SetPresent()
                            For Each thisVertex In thisVertices.Vertex
                                ' Vertices are rebuilt from their five coordinates and appended
                                ' after any local lists.
                                Dim newVertex As New EndShapeVertex(thisVertex.X, thisVertex.Y, thisVertex.Z, thisVertex.U, thisVertex.V)
                                newVertices.Vertex.Add(newVertex)
                            Next
                            Me.Vertices.Add(newVertices)
                        Next
                    End If
                Else
                    ' nothing inherited so do nothing
                End If

                ' end shape is built
                fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A shape array of a part. It has the same layout as an end shape but with offset and interval
    ''' lengths in place of the flags. Its vertex lists reuse EndShapeVertices.
    ''' </summary>
    Public Class PartArray
        Inherits MstsParameter

        Public Inherit As ProfileInherits
        Public Protect As ProfileProtect
        Public Drop As ProfileDrop
        Public Material As PartMaterial = New PartMaterial()
        Public Offset As PartOffset = New PartOffset()
        Public Interval As PartInterval = New PartInterval()
        Public SmoothGroup As PartSmoothGroup = New PartSmoothGroup()
        Public ClearVertices As PartClearVertices = New PartClearVertices()
        Public Vertices As List(Of EndShapeVertices) = New List(Of EndShapeVertices)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        Private fBuilt As Boolean = False

        Sub New()
            ' Inherit, Protect and Drop are created in the constructor rather than at their
            ' declarations, which has the same effect for the code here.
            MyBase.New("shape_array")
            Inherit = New ProfileInherits
            Protect = New ProfileProtect
            Drop = New ProfileDrop
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public ReadOnly Property IsBuilt() As Boolean
            Get
                ' True when there is no inherits tag or after InheritArray has merged from a built
                ' source.
                Return (Inherit.IsNull Or Me.fBuilt)
            End Get
        End Property

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "material"
                        Material.ReadFromStream(newToken, stream)

                    Case "offset"
                        Offset.ReadFromStream(newToken, stream)

                    Case "interval"
                        Interval.ReadFromStream(newToken, stream)

                    Case "smooth_group"
                        SmoothGroup.ReadFromStream(newToken, stream)

                    Case "clear_vertices"
                        ClearVertices.ReadFromStream(newToken, stream)

                    Case "vertices"
                        Dim newVertices As New EndShapeVertices
                        newVertices.ReadFromStream(newToken, stream)
                        Vertices.Add(newVertices)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Tags, material, offset, interval, smooth group and the clear marker are written first,
        ''' then every vertex list.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If Not (Drop.IsNull) Then Drop.WriteToStream(stream, indent)
            If Not (Material.IsNull) Then Material.WriteToStream(stream, indent)
            If Not (Offset.IsNull) Then Offset.WriteToStream(stream, indent)
            If Not (Interval.IsNull) Then Interval.WriteToStream(stream, indent)
            If Not (SmoothGroup.IsNull) Then SmoothGroup.WriteToStream(stream, indent)
            If Not (ClearVertices.IsNull) Then ClearVertices.WriteToStream(stream, indent)
            For Each thisVertices In Vertices
                thisVertices.WriteToStream(stream, indent)
            Next
        End Sub

        Public Sub InheritArray(ByVal sa As PartArray)
            Dim thisVertices As EndShapeVertices
            Dim newVertices As EndShapeVertices

            ' inherit from source array if built
            If (sa.IsBuilt And Not fBuilt) Then
                If (Drop.IsNull) Then
                    ' not dropped so inherit everything
                    If (Material.IsNull) Then
                        Me.Material.MatName.value = sa.Material.MatName.value
                        Me.Material.SetPresent()
                    End If

                    If (Offset.IsNull) Then
                        Me.Offset.Length.value = sa.Offset.Length.value
                        Me.Offset.SetPresent()
                    End If

                    If (Interval.IsNull) Then
                        Me.Interval.Length.value = sa.Interval.Length.value
                        Me.Interval.SetPresent()
                    End If

                    If (SmoothGroup.IsNull) Then
                        Me.SmoothGroup.Group.value = sa.SmoothGroup.Group.value
                        Me.SmoothGroup.SetPresent()
                    End If

                    If (ClearVertices.IsNull) Then
                        ' vertices
                        For Each thisVertices In sa.Vertices
                            newVertices = New EndShapeVertices
                            newVertices.SetPresent()
                            For Each thisVertex In thisVertices.Vertex
                                ' Each 3D vertex is rebuilt from its coordinates, so the two
                                ' arrays never share vertex objects.
                                Dim newVertex As New EndShapeVertex(thisVertex.X, thisVertex.Y, thisVertex.Z, thisVertex.U, thisVertex.V)
                                newVertices.Vertex.Add(newVertex)
                            Next
                            Me.Vertices.Add(newVertices)
                        Next
                    End If
                Else
                    ' nothing inherited so do nothing
                End If

                ' array is built
                fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds only a material name string. This class does not match it against the entries of
    ''' ProfileMaterials.
    ''' </summary>
    Public Class PartMaterial
        Inherits MstsParameter

        Public MatName As MstsString = New MstsString("Name", "")

        Sub New()
            MyBase.New("material")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(MatName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(MatName)
        End Sub
    End Class

    ''' <summary>
    ''' Minimum segment length, one float with default 0.0.
    ''' </summary>
    Public Class PartMinSegLength
        Inherits MstsParameter

        Public Length As MstsFloat = New MstsFloat("Length", 0.0)

        Sub New()
            MyBase.New("min_seg_len")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Length)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Length)
        End Sub
    End Class

    ''' <summary>
    ''' Maximum segment length, one float with default 0.0.
    ''' </summary>
    Public Class PartMaxSegLength
        Inherits MstsParameter

        Public Length As MstsFloat = New MstsFloat("Length", 0.0)

        Sub New()
            MyBase.New("max_seg_len")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Length)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Length)
        End Sub
    End Class

    ''' <summary>
    ''' Minimum segment angle, one float. Its default differs from the zero used by the length
    ''' blocks.
    ''' </summary>
    Public Class PartMinSegAngle
        Inherits MstsParameter

        Public Angle As MstsFloat = New MstsFloat("Angle", 0.5)

        Sub New()
            MyBase.New("min_seg_angle")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Angle)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Angle)
        End Sub
    End Class

    ''' <summary>
    ''' Smooth group number, stored as an unsigned integer with default 0.
    ''' </summary>
    Public Class PartSmoothGroup
        Inherits MstsParameter

        Public Group As MstsUint = New MstsUint("Group", 0)

        Sub New()
            MyBase.New("smooth_group")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Group)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Group)
        End Sub
    End Class

    ''' <summary>
    ''' Sub-object id, an unsigned integer read and written by LodObject and copied by InheritObject
    ''' when absent locally.
    ''' </summary>
    Public Class LodSubObjectId
        Inherits MstsParameter

        Public Id As MstsUint = New MstsUint("Id", 0)

        Sub New()
            MyBase.New("sub_object_id")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Id)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Id)
        End Sub
    End Class

    ''' <summary>
    ''' A list of 2D extrusion vertices. It accepts only vertex children; any other token ends
    ''' reading.
    ''' </summary>
    Public Class PartVertices
        Inherits MstsParameter

        Public Vertex As List(Of PartVertex) = New List(Of PartVertex)

        Sub New()
            MyBase.New("vertices")
        End Sub

        Public Overloads Sub Add(ByVal newVertex As PartVertex)
            Vertex.Add(newVertex)
        End Sub

        Public Overrides Function HasContent() As Boolean
            ' Reports content only when at least one vertex exists; an empty list reports none.
            Return (Vertex.Count > 0)
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "vertex"
                        Dim newVertex As New PartVertex
                        newVertex.ReadFromStream(newToken, stream)
                        Vertex.Add(newVertex)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            For Each thisVertex In Vertex
                thisVertex.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A list of 3D vertices used by end shapes and shape arrays. Apart from the vertex type it
    ''' matches PartVertices.
    ''' </summary>
    Public Class EndShapeVertices
        Inherits MstsParameter

        Public Vertex As List(Of EndShapeVertex) = New List(Of EndShapeVertex)

        Sub New()
            MyBase.New("vertices")
        End Sub

        Public Overrides Function HasContent() As Boolean
            ' Content exists only when the list holds a vertex.
            Return (Vertex.Count > 0)
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "vertex"
                        Dim newVertex As New EndShapeVertex
                        newVertex.ReadFromStream(newToken, stream)
                        Vertex.Add(newVertex)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            For Each thisVertex In Vertex
                thisVertex.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A 2D point with a UV coordinate pair. The X, Y, U and V properties read straight through to
    ''' those two children.
    ''' </summary>
    Public Class PartVertex
        Inherits MstsParameter

        Public Point As VertexPoint = New VertexPoint()
        Public UVPoint As VertexUvPoint = New VertexUvPoint()

        Sub New()
            MyBase.New("vertex")
        End Sub

        ''' <summary>
        ''' Replaces both default children with ones holding the given numbers and marks the vertex
        ''' present so it is written. Example: New PartVertex(1, 2, 0.5, 0) gives X 1, Y 2, U 0.5
        ''' and V 0.
        ''' </summary>
        Sub New(ByVal x As Single, ByVal y As Single, ByVal u As Single, ByVal v As Single)
            MyBase.New("vertex")
            Point = New VertexPoint(x, y)
            UVPoint = New VertexUvPoint(u, v)
            SetPresent()
        End Sub

        Public ReadOnly Property X() As Single
            Get
                Return Point.X.value
            End Get
        End Property

        Public ReadOnly Property Y() As Single
            Get
                Return Point.Y.value
            End Get
        End Property

        Public ReadOnly Property U() As Single
            Get
                Return UVPoint.U.value
            End Get
        End Property

        Public ReadOnly Property V() As Single
            Get
                Return UVPoint.V.value
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Expects exactly a point followed by a uv_point. Each token from PeekStart is handed on
        ''' without its name being checked.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim newToken As MstsToken = stream.PeekStart
            Point.ReadFromStream(newToken, stream)
            newToken = stream.PeekStart
            UVPoint.ReadFromStream(newToken, stream)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Point.IsNull) Then Point.WriteToStream(stream, indent)
            If Not (UVPoint.IsNull) Then UVPoint.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' A 3D point with a UV pair, used by end shapes and arrays. Reading, writing and the
    ''' coordinate constructor follow PartVertex with Z added.
    ''' </summary>
    Public Class EndShapeVertex
        Inherits MstsParameter

        Public Point As Vertex3DPoint = New Vertex3DPoint()
        Public UVPoint As VertexUvPoint = New VertexUvPoint()

        Sub New()
            MyBase.New("vertex")
        End Sub

        ''' <summary>
        ''' Builds both children from the numbers given and marks the vertex present.
        ''' InheritEndShape and InheritArray use this to copy vertices.
        ''' </summary>
        Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal u As Single, ByVal v As Single)
            MyBase.New("vertex")
            Point = New Vertex3DPoint(x, y, z)
            UVPoint = New VertexUvPoint(u, v)
            SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim newToken As MstsToken = stream.PeekStart
            Point.ReadFromStream(newToken, stream)
            newToken = stream.PeekStart
            UVPoint.ReadFromStream(newToken, stream)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Point.IsNull) Then Point.WriteToStream(stream, indent)
            If Not (UVPoint.IsNull) Then UVPoint.WriteToStream(stream, indent)
        End Sub

        Public ReadOnly Property X() As Single
            Get
                Return Point.X.value
            End Get
        End Property

        Public ReadOnly Property Y() As Single
            Get
                Return Point.Y.value
            End Get
        End Property

        Public ReadOnly Property Z() As Single
            Get
                Return Point.Z.value
            End Get
        End Property

        Public ReadOnly Property U() As Single
            Get
                Return UVPoint.U.value
            End Get
        End Property

        Public ReadOnly Property V() As Single
            Get
                Return UVPoint.V.value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Two floats, read and written in the order X then Y.
    ''' </summary>
    Public Class VertexPoint
        Inherits MstsParameter

        Public X As MstsFloat = New MstsFloat("X", 0.0)
        Public Y As MstsFloat = New MstsFloat("Y", 0.0)

        Sub New()
            MyBase.New("point")
        End Sub

        ''' <summary>
        ''' Creates new X and Y floats holding the given values and marks the point present.
        ''' </summary>
        Sub New(ByVal pX As Single, ByVal pY As Single)
            MyBase.New("point")
            X = New MstsFloat("X", pX)
            Y = New MstsFloat("Y", pY)
            SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(X)
            stream.ReadFloat(Y)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(X)
            stream.WriteFloat(Y)
        End Sub
    End Class

    ''' <summary>
    ''' Three floats, read and written in the order X, Y, Z.
    ''' </summary>
    Public Class Vertex3DPoint
        Inherits MstsParameter

        Public X As MstsFloat = New MstsFloat("X", 0.0)
        Public Y As MstsFloat = New MstsFloat("Y", 0.0)
        Public Z As MstsFloat = New MstsFloat("Z", 0.0)

        Sub New()
            MyBase.New("point")
        End Sub

        Sub New(ByVal pX As Single, ByVal pY As Single, ByVal pZ As Single)
            MyBase.New("point")
            X = New MstsFloat("X", pX)
            Y = New MstsFloat("Y", pY)
            Z = New MstsFloat("Z", pZ)
            SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(X)
            stream.ReadFloat(Y)
            stream.ReadFloat(Z)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(X)
            stream.WriteFloat(Y)
            stream.WriteFloat(Z)
        End Sub
    End Class

    ''' <summary>
    ''' Texture coordinates U then V, read and written in that order.
    ''' </summary>
    Public Class VertexUvPoint
        Inherits MstsParameter

        Public U As MstsFloat = New MstsFloat("U", 0.0)
        Public V As MstsFloat = New MstsFloat("V", 0.0)

        Sub New()
            MyBase.New("uv_point")
        End Sub

        Sub New(ByVal pU As Single, ByVal pV As Single)
            MyBase.New("uv_point")
            U = New MstsFloat("U", pU)
            V = New MstsFloat("V", pV)
            SetPresent()
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(U)
            stream.ReadFloat(V)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(U)
            stream.WriteFloat(V)
        End Sub
    End Class

    ''' <summary>
    ''' Presence flag block with an optional number, read only if something precedes the closing
    ''' token and written only when not null. InheritEndShape copies only the flag's presence.
    ''' </summary>
    Public Class PartAtStart
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("at_start")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' At-end flag, handled exactly like the at-start flag.
    ''' </summary>
    Public Class PartAtEnd
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("at_end")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Mirror flag for the X axis, handled exactly like the at-start flag.
    ''' </summary>
    Public Class PartMirrorX
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("mirror_x")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Mirror flag for the Z axis, handled exactly like the at-start flag.
    ''' </summary>
    Public Class PartMirrorZ
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("mirror_z")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Offset length of a shape array, one float with default 0.0.
    ''' </summary>
    Public Class PartOffset
        Inherits MstsParameter

        Public Length As MstsFloat = New MstsFloat("Length", 0.0)

        Sub New()
            MyBase.New("offset")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Length)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Length)
        End Sub
    End Class

    ''' <summary>
    ''' Interval length of a shape array, one float with default 0.0.
    ''' </summary>
    Public Class PartInterval
        Inherits MstsParameter

        Public Length As MstsFloat = New MstsFloat("Length", 0.0)

        Sub New()
            MyBase.New("interval")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Length)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Length)
        End Sub
    End Class

    ''' <summary>
    ''' The detail-level table. It has the same layout and merge rules as the materials and parts
    ''' tables, holding ProfileDetailLevel entries keyed by tag.
    ''' </summary>
    Public Class ProfileDetailLevels
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        ''' <summary>
        ''' Keyed by tag. A repeated level tag throws from Dictionary.Add, whether it comes from
        ''' reading or from Add.
        ''' </summary>
        Public Lod As Dictionary(Of String, ProfileDetailLevel) = New Dictionary(Of String, ProfileDetailLevel)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        ''' <summary>
        ''' Set only by InheritLods.
        ''' </summary>
        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("detail_levels")
        End Sub

        ''' <summary>
        ''' Keyed by Token.Tag; a tag already present throws.
        ''' </summary>
        Public Overloads Sub Add(ByVal newLod As ProfileDetailLevel)
            Lod.Add(newLod.Token.Tag, newLod)
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Built only when every level is built and this table's own inherits tag, if any, has
        ''' been merged. An empty table with no inherits tag counts as built.
        ''' </summary>
        Public ReadOnly Property IsBuilt() As Boolean
            Get
                ' Example: no inherits tag, levels "near" and "far", with "far" carrying an
                ' unmerged inherits tag. The value starts True and "far" makes it False.
                Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)
                For Each thisLod As ProfileDetailLevel In Lod.Values
                    If Not (thisLod.isBuilt) Then
                        fBuilt = False
                    End If
                Next

                Return fBuilt
            End Get
        End Property

        ''' <summary>
        ''' Copies each level through ProfileDetailLevel.Copy. The block-level tags and the merged
        ''' flag are not carried over.
        ''' </summary>
        Public Function Copy() As ProfileDetailLevels
            Dim newProfileLods As ProfileDetailLevels = New ProfileDetailLevels
            For Each thisLod As ProfileDetailLevel In Lod.Values
                Dim newLodItem As ProfileDetailLevel = thisLod.Copy
                newProfileLods.Lod.Add(newLodItem.Tag, newLodItem)
            Next
            Return newProfileLods
        End Function

        ''' <summary>
        ''' Reads comments, block-level tags and detail_level blocks, each keyed by its tag.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "detail_level"
                        Dim newLod As New ProfileDetailLevel
                        newLod.ReadFromStream(newToken, stream)
                        Lod.Add(newLod.Tag, newLod)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Block-level tags come first, then every level in dictionary order.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If (Not Drop.IsNull()) Then Drop.WriteToStream(stream, indent)
            For Each thisLod As ProfileDetailLevel In Lod.Values
                thisLod.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' Merges the source's detail levels into this table. If the source table is not built,
        ''' nothing changes, so resolve the source profile first. A table already merged is not
        ''' merged again.
        ''' </summary>
        Public Sub InheritLods(ByVal lods As ProfileDetailLevels)
            ' only inherit if source lods is built
            If (lods.IsBuilt And Not fBuilt) Then
                ' A drop on the table skips the source, and the else branch removes local levels
                ' too.
                If (Drop.IsNull) Then
                    ' no drop, so inherit source lods
                    For Each lodItem In lods.Lod.Values
                        ' Example: local {0, 1 (with drop)} and source {1, 2}. Level 1 is removed,
                        ' level 0 is untouched, and level 2 is added through InheritLod. The
                        ' result is {0, 2}.
                        If Lod.ContainsKey(lodItem.Tag) Then
                            ' existing lod- check for inheritance
                            ' this ensures loose ends are converted to part or lod facets if required
                            If (Lod(lodItem.Tag).Drop.IsNull) Then
                                ' no drop, so inherit source lod
                                Lod(lodItem.Tag).InheritLod(lodItem)
                            Else
                                ' drop - so ignore this lod
                                Lod.Remove(lodItem.Tag)
                            End If
                        Else
                            ' not an existing lod so inherit whole lod
                            Dim newProfileLod As New ProfileDetailLevel
                            ' The new level gets the source's tag and is marked present before
                            ' merging, so it is written under that tag.
                            newProfileLod.Token.Tag = lodItem.Tag
                            newProfileLod.SetPresent()
                            ' inherit source lod
                            newProfileLod.InheritLod(lodItem)
                            Lod.Add(lodItem.Tag, newProfileLod)
                        End If
                    Next
                Else
                    ' lods dropped from source so do not inherit
                    Lod.Clear()
                End If

                ' set present if have lod, absent if not
                If Lod.Count > 0 Then
                    Me.SetPresent()
                Else
                    Me.SetAbsent()
                End If

                ' lods are built
                fBuilt = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One detail level: distance, quality and a single core object that holds the parts shown at
    ''' this level.
    ''' </summary>
    Public Class ProfileDetailLevel
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Drop As ProfileDrop = New ProfileDrop()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Distance As LodDistance = New LodDistance()
        Public Quality As LodQuality = New LodQuality()
        Public LodObject As LodObject = New LodObject()
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        Private fBuilt As Boolean = False

        Sub New()
            MyBase.New("detail_level")
        End Sub

        ''' <summary>
        ''' Looks only at the level's own inherits tag and merged flag. The core object's isBuilt is
        ''' not consulted.
        ''' </summary>
        Public ReadOnly Property isBuilt() As Boolean
            Get
                Dim fBuilt As Boolean = (Inherit.IsNull Or Me.fBuilt)

                Return fBuilt
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "detail_distance"
                        Distance.ReadFromStream(newToken, stream)

                    Case "detail_quality"
                        Quality.ReadFromStream(newToken, stream)

                    Case "object"
                        LodObject.ReadFromStream(newToken, stream)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub


        ''' <summary>
        ''' The copy gets the tag, distance and quality values, and a fresh core object with the
        ''' same tag, sub-object id and part lists. The part and drop-part entries are the same
        ''' instances as in this level.
        ''' </summary>
        Public Function Copy() As ProfileDetailLevel
            Dim newLod As ProfileDetailLevel = New ProfileDetailLevel
            newLod.Token.Tag = Tag
            newLod.Distance.distance.value = Distance.distance.value
            newLod.Quality.perc.value = Quality.perc.value

            ' the core lod
            newLod.LodObject = New LodObject
            newLod.LodObject.Token.Tag = LodObject.Tag
            ' Only the id value is copied. The core object's origin and inherits tag are not
            ' carried over.
            newLod.LodObject.SubObjectId.Id.value = LodObject.SubObjectId.Id.value
            ' parts
            For Each objectPart In LodObject.Part
                newLod.LodObject.Part.Add(objectPart)
            Next
            For Each objectDropPart In LodObject.DropPart
                newLod.LodObject.DropPart.Add(objectDropPart)
            Next

            ' and all the named lods
            For Each thisLodObject In LodObject.Children.Values
                Dim newLodObject As New LodObject
                newLodObject.SubObjectId.Id.value = thisLodObject.SubObjectId.Id.value
                newLodObject.Token.Tag = thisLodObject.Tag
                ' parts
                For Each objectPart In thisLodObject.Part
                    newLodObject.Part.Add(objectPart)
                Next
                For Each objectDropPart In thisLodObject.DropPart
                    newLodObject.DropPart.Add(objectDropPart)
                Next
                ' Keyed by the child's tag. A repeated child tag throws from Dictionary.Add.
                newLod.LodObject.Children.Add(newLodObject.Tag, newLodObject)
            Next

            Return newLod
        End Function


        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If (Not Drop.IsNull()) Then Drop.WriteToStream(stream, indent)
            If Not (Distance.IsNull) Then Distance.WriteToStream(stream, indent)
            If Not (Quality.IsNull) Then Quality.WriteToStream(stream, indent)
            ' The core object is written last, after distance and quality.
            If Not (LodObject.isnull()) Then LodObject.WriteToStream(stream, indent)
        End Sub

        ''' <summary>
        ''' Merges once, after the source level is built. InheritLods calls this only for levels
        ''' without a drop, and only this branch sets the merged flag.
        ''' </summary>
        Public Sub InheritLod(ByVal dl As ProfileDetailLevel)
            ' only inherit is source lod is built
            If (dl.isBuilt And Not fBuilt) Then
                If (Drop.IsNull) Then
                    ' no drop so can inherit
                    If (Distance.IsNull) Then
                        ' Distance and quality are copied as values into this level's own objects.
                        Distance.distance.value = dl.Distance.distance.value
                        Distance.SetPresent()
                    End If
                    If (Quality.IsNull) Then
                        Quality.perc.value = dl.Quality.perc.value
                        Quality.SetPresent()
                    End If
                    ' lod object
                    If (LodObject.IsNull) Then
                        ' if core lod not present, create it
                        LodObject = New LodObject
                        ' A missing core object is replaced by a fresh one tagged like the
                        ' source's, marked present and merged. An existing core object is merged
                        ' in place and then marked present.
                        LodObject.Token.Tag = dl.LodObject.Tag
                        LodObject.SetPresent()
                        LodObject.InheritObject(dl.LodObject)
                    Else
                        ' else core lod exists so just inherit
                        LodObject.InheritObject(dl.LodObject)
                        LodObject.SetPresent()
                    End If
                    ' lod is built
                    fBuilt = True
                Else
                    ' nothing else inherited
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Detail distance, one float created without an explicit default.
    ''' </summary>
    Public Class LodDistance
        Inherits MstsParameter

        Public distance As MstsFloat = New MstsFloat("distance")

        Sub New()
            MyBase.New("detail_distance")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(distance)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(distance)
        End Sub
    End Class

    ''' <summary>
    ''' Detail quality, one unsigned integer created without an explicit default.
    ''' </summary>
    Public Class LodQuality
        Inherits MstsParameter

        Public perc As MstsUint = New MstsUint("Perc")

        Sub New()
            MyBase.New("detail_quality")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(perc)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(perc)
        End Sub
    End Class

    ''' <summary>
    ''' A node in a tree of objects. It holds a list of part names to show, a list of part names to
    ''' drop, and child objects keyed by tag, each child with the same layout.
    ''' </summary>
    Public Class LodObject
        Inherits MstsParameter

        Public Inherit As ProfileInherits = New ProfileInherits()
        Public Protect As ProfileProtect = New ProfileProtect()
        Public Drop As ProfileDrop = New ProfileDrop()
        Public SubObjectId As LodSubObjectId = New LodSubObjectId()
        Public Origin As ObjectOrigin = New ObjectOrigin()
        ''' <summary>
        ''' Read entries are appended even if a name repeats. Only InheritObject checks names before
        ''' adding.
        ''' </summary>
        Public Part As List(Of ObjectPart) = New List(Of ObjectPart)
        Public DropPart As List(Of ObjectDropPart) = New List(Of ObjectDropPart)
        ''' <summary>
        ''' Keyed by the child's tag. Reading a second child with the same tag throws.
        ''' </summary>
        Public Children As Dictionary(Of String, LodObject) = New Dictionary(Of String, LodObject)
        Public Comments As List(Of MstsComment) = New List(Of MstsComment)

        Sub New()
            MyBase.New("object")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Unlike the other IsBuilt checks, this one ignores the object's own inherits tag and
        ''' keeps no merged flag. It starts at True and is cleared only when a child, judged by the
        ''' same rule in turn, reports unbuilt.
        ''' </summary>
        Public ReadOnly Property isBuilt() As Boolean
            Get
                Dim fBuilt As Boolean = True
                For Each thisLod As LodObject In Children.Values
                    If Not (thisLod.isBuilt) Then
                        fBuilt = False
                    End If
                Next

                Return fBuilt
            End Get
        End Property

        ''' <summary>
        ''' Walks DropPart and stops at the first entry whose name equals the argument. Example:
        ''' drop parts "a" and "b", asked for "b": the first entry fails, the second matches, and
        ''' the result is True. No As clause, so it returns Object.
        ''' </summary>
        Public ReadOnly Property IsDropPart(ByVal name As String)
            Get
                IsDropPart = False
                For Each thisDropPart In DropPart
                    If (thisDropPart.PartName.value = name) Then
                        IsDropPart = True
                        Exit For
                    End If
                Next
                Return IsDropPart
            End Get
        End Property

        ''' <summary>
        ''' Reads nested object blocks recursively through a new LodObject for each one, along with
        ''' part and drop_part entries.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(Me.Token)
                Dim newToken As MstsToken = stream.PeekStart
                Select Case newToken.Name
                    Case "comment"
                        Dim newComment As New MstsComment
                        newComment.ReadFromStream(newToken, stream)
                        Comments.Add(newComment)

                    Case "inherits"
                        Inherit.ReadFromStream(newToken, stream)

                    Case "protect"
                        Protect.ReadFromStream(newToken, stream)

                    Case "drop"
                        Drop.ReadFromStream(newToken, stream)

                    Case "sub_object_id"
                        SubObjectId.ReadFromStream(newToken, stream)

                    Case "origin"
                        Origin.ReadFromStream(newToken, stream)

                    Case "part"
                        Dim newObjectPart As New ObjectPart
                        newObjectPart.ReadFromStream(newToken, stream)
                        Part.Add(newObjectPart)

                    Case "drop_part"
                        Dim newObjectDropPart As New ObjectDropPart
                        newObjectDropPart.ReadFromStream(newToken, stream)
                        DropPart.Add(newObjectDropPart)

                    Case "object"
                        Dim newSubLodObject As New LodObject
                        newSubLodObject.ReadFromStream(newToken, stream)
                        Children.Add(newSubLodObject.Tag, newSubLodObject)

                    Case Else
                        Me.ParserUnexpectedChild(newToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Output order: tags, sub-object id, origin, parts, drop parts, then each child object,
        ''' which writes its own subtree.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not (Inherit.IsNull) Then Inherit.WriteToStream(stream, indent)
            If Not (Protect.IsNull) Then Protect.WriteToStream(stream, indent)
            If (Not Drop.IsNull()) Then Drop.WriteToStream(stream, indent)
            If Not (SubObjectId.IsNull) Then SubObjectId.WriteToStream(stream, indent)
            If Not (Origin.IsNull) Then Origin.WriteToStream(stream, indent)
            For Each objectPart In Part
                objectPart.WriteToStream(stream, indent)
            Next
            For Each objectDropPart In DropPart
                objectDropPart.WriteToStream(stream, indent)
            Next
            For Each thisLodObject In Children.Values
                thisLodObject.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' There is no merged flag here, so each call merges again. Parts are checked by name, but
        ''' drop parts are appended without a name check.
        ''' </summary>
        Public Sub InheritObject(ByVal lo As LodObject)
            ' only inherit if source object is built
            If (lo.isBuilt) Then
                ' A drop on this object takes nothing from the source, not even the sub-object id
                ' or origin.
                If (Drop.IsNull) Then
                    ' no drop so can inherit
                    If SubObjectId.IsNull Then
                        SubObjectId.Id.value = lo.SubObjectId.Id.value
                        SubObjectId.SetPresent()
                    End If

                    If (Origin.IsNull) Then
                        ' All three origin coordinates are copied together as values, and only
                        ' when this object has no origin of its own.
                        Origin.X.value = lo.Origin.X.value
                        Origin.Y.value = lo.Origin.Y.value
                        Origin.Z.value = lo.Origin.Z.value
                        Origin.SetPresent()
                    Else
                        ' already present so do not inherit
                    End If

                    ' parts
                    For Each objectPart In lo.Part
                        ' The new part is built before the name check and is simply discarded when
                        ' the name is already listed. Example: local parts [A] and source [A, B]
                        ' give [A, B].
                        Dim newPart As New ObjectPart
                        newPart.PartName.value = objectPart.PartName.value
                        newPart.SetPresent()
                        Dim fPartExists As Boolean = False
                        For Each thisPart In Part
                            If (thisPart.PartName.value = objectPart.PartName.value) Then
                                fPartExists = True
                                Exit For
                            End If
                        Next
                        ' only inherit if not already included
                        If Not (fPartExists) Then
                            Part.Add(newPart)
                        End If
                    Next

                    ' drop parts
                    For Each objectDropPart In lo.DropPart
                        ' Each source drop part becomes a new entry carrying the same name, marked
                        ' present and appended.
                        Dim newObjectDropPart As New ObjectDropPart
                        newObjectDropPart.PartName.value = objectDropPart.PartName.value
                        newObjectDropPart.SetPresent()
                        DropPart.Add(newObjectDropPart)
                    Next

                    ' sub object
                    For Each childLodObject In lo.Children.Values
                        ' Children merge recursively. An existing child without a drop inherits
                        ' from the matching source child, and one with a drop is removed. A
                        ' missing child is created under the source's tag, marked present and
                        ' merged.
                        If Children.ContainsKey(childLodObject.Tag) Then
                            ' existing child object- check for inheritance
                            ' this ensures loose ends are converted to subsequent lod facets if required
                            If (Children(childLodObject.Tag).Drop.IsNull) Then
                                ' no drop, so inherit source lod object
                                Children(childLodObject.Tag).InheritObject(childLodObject)
                            Else
                                ' drop - so ignore this child object
                                Children.Remove(childLodObject.Tag)
                            End If
                        Else
                            ' not an existing child object so inherit whole child object
                            Dim newChildLodObject As New LodObject
                            newChildLodObject.Token.Tag = childLodObject.Tag
                            newChildLodObject.SetPresent()
                            ' inherit source lod object
                            newChildLodObject.InheritObject(childLodObject)
                            Children.Add(childLodObject.Tag, newChildLodObject)
                        End If
                    Next
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A part name listed by a detail-level object.
    ''' </summary>
    Public Class ObjectPart
        Inherits MstsParameter

        Public PartName As MstsString = New MstsString("Name", "")

        Sub New()
            MyBase.New("part")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(PartName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(PartName)
        End Sub
    End Class

    ''' <summary>
    ''' A part name listed for dropping. IsDropPart searches these names.
    ''' </summary>
    Public Class ObjectDropPart
        Inherits MstsParameter

        Public PartName As MstsString = New MstsString("Name", "")

        Sub New()
            MyBase.New("drop_part")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(PartName)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(PartName)
        End Sub
    End Class

    ''' <summary>
    ''' Drop marker with an optional number. Its presence is what every Inherit method in this file
    ''' tests through Drop.IsNull.
    ''' </summary>
    Public Class ProfileDrop
        Inherits MstsParameter

        Public [void] As MstsUint = New MstsUint("Void")

        Sub New()
            MyBase.New("drop")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The number is read only when something precedes the closing token, so a bare drop
            ' block stays numberless but is still present.
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint([void])
            End If
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not [void].IsNull Then
                stream.WriteUint([void])
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Origin of a detail-level object: three floats read and written as x, y, z, and copied
    ''' together by InheritObject.
    ''' </summary>
    Public Class ObjectOrigin
        Inherits MstsParameter

        Public X As MstsFloat = New MstsFloat("x", 0.0)
        Public Y As MstsFloat = New MstsFloat("y", 0.0)
        Public Z As MstsFloat = New MstsFloat("z", 0.0)

        Sub New()
            MyBase.New("origin")
        End Sub

        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(X)
            stream.ReadFloat(Y)
            stream.ReadFloat(Z)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(X)
            stream.WriteFloat(Y)
            stream.WriteFloat(Z)
        End Sub
    End Class
End Class
