' Models a nested package description as a tree of element classes, each of which reads itself
' from an MstsStreamReader and writes itself back to an MstsStreamWriter. Reading runs top-down:
' each container loops over its child tokens, peeks the next child's name, and hands the reader to
' the matching element, so the call nesting follows the input nesting. Writing walks the same tree
' in a fixed order per class and skips parts that hold no value or have empty lists. WriteToText
' sends the writer output to memory and decodes its two-byte units into a string. Every container
' stops at the first child name it does not know, logs an error and moves the reader to the end of
' the input.
Option Explicit On

Imports System.Text

''' <summary>
''' Root element. Its four child sections start as empty instances, so the write path can test them
''' even when the input had no such section.
''' </summary>
Public Class dppPackage
    Inherits MstsParameter

    Public Sub New()
        ' The literal given to the base is the same one the parent's Select Case matches on.
        ' Renaming one without the other stops the element from being recognised when read.
        MyBase.New("package")
    End Sub
    ''' <summary>
    ''' Returns True, as every class in this file that reads nested child elements does. The classes
    ''' that read only inline values return False.
    ''' </summary>
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Replaced by a fresh instance each time a "head" child is read, so a later duplicate
    ''' overwrites an earlier one.
    ''' </summary>
    Public head As New dppHead
    ''' <summary>
    ''' WriteContentToStream looks only at this cert's key to decide whether the cert is written at
    ''' all.
    ''' </summary>
    Public cert As New dppCert
    Public unknown2 As New dppUnknown2
    ''' <summary>
    ''' Its profile list's Count decides on write whether the profiles section appears.
    ''' </summary>
    Public profiles As New dppProfiles
    Public dppText As String

    ''' <summary>
    ''' Repeats until the reader reports the end of this element's token. It peeks each child's
    ''' start token to pick a handler, then lets that child read its own span before moving on to
    ''' the next one.
    ''' </summary>
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        While Not stream.IsAtEnd(token)
            ' Peeking leaves the start token unconsumed, and the same token object is passed to
            ' the child's ReadFromStream as its first argument.
            Dim childToken As MstsToken = stream.PeekStart()
            ' Child names are matched against exact string literals, so a token spelled
            ' differently in the input falls through to Case Else.
            Select Case childToken.Name

                Case "head"
                    head = New dppHead
                    head.ReadFromStream(childToken, stream)
                Case "cert"
                    cert = New dppCert
                    cert.ReadFromStream(childToken, stream)
                Case "unknown2"
                    unknown2 = New dppUnknown2
                    unknown2.ReadFromStream(childToken, stream)
                Case "profiles"
                    profiles = New dppProfiles
                    profiles.ReadFromStream(childToken, stream)
                Case Else
                    ' The message carries the element name, the file name and the base stream's
                    ' byte offset. The reader is then moved to the end of the underlying stream
                    ' and the method returns, so the rest of the input is abandoned instead of
                    ' only this child being skipped.
                    stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                    stream.Position = stream.basestream.Length
                    Return
            End Select
            ' Whitespace after each child is skipped so that the next IsAtEnd and PeekStart calls
            ' begin at a token rather than at blank space.
            stream.SkipWhiteSpace()
        End While
    End Sub

    ''' <summary>
    ''' Emits the head every time. The cert and the profiles section are added only when the
    ''' conditions below hold, so what comes out depends on content rather than on what was read.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        head.WriteToStream(stream, indent)
        ' The cert is written only when its key holds a value. A cert that has a title or email
        ' but no key is left out entirely.
        If Not cert.key.IsNull Then cert.WriteToStream(stream, indent)
        ' An empty profile list suppresses the profiles section, so a package with zero profiles
        ' produces no profiles element.
        If profiles.profile.Count > 0 Then profiles.WriteToStream(stream, indent)
    End Sub

    ''' <summary>
    ''' Produces the package as text by writing it through an in-memory MstsUniWriter and decoding
    ''' that writer's bytes. The text therefore matches exactly what the writer emits, including the
    ''' header written first.
    ''' </summary>
    Public Function WriteToText() As String
        Dim writer As New MstsUniWriter
        writer.WriteHeader("-"c, ChrW(0))
        ' The whole tree is serialised here through the same WriteContentToStream chain used for
        ' stream output.
        writer.WriteParameter(Me)
        ' A line break is appended after the package, so the returned text always ends with it.
        writer.WriteCrLf()

        Dim sb As New StringBuilder
        Dim length As Integer
        Dim code As Integer
        ' The writer's stream is rewound to position 0 before reading back. Without this, ReadByte
        ' would start at the end and return -1 for every call.
        writer.basestream.Position = 0
        ' The length is taken once before the loop, so it covers everything written above, the
        ' header included.
        length = CInt(writer.basestream.Length)
        ' Steps by two because each character occupies two bytes. The loop variable only counts;
        ' the stream position itself advances through the two ReadByte calls.
        For i As Integer = 0 To length - 1 Step 2
            ' The low byte comes first and the high byte is scaled by 256. For example, bytes 0x41
            ' then 0x00 give 65 + 0 * 256 = 65, which ChrW turns into "A".
            code = writer.basestream.ReadByte()
            code += writer.basestream.ReadByte() * 256
            ' Each ChrW call yields one UTF-16 code unit. A character outside the basic plane
            ' arrives as two consecutive units and becomes a surrogate pair in the result.
            sb.Append(ChrW(code))
        Next
        Return sb.ToString
    End Function

    ' head section
    ' head
    '  id 123
    '  title "A 330.dpk"
    '  email ""
    '  support https://www.microsoftflightsimulator.com/desktop-toolbar/?pkgId=9163
    '  gauge 1.435000
    'endhead

    Public Class dppHead
        Inherits MstsParameter

        ''' <summary>
        ''' Header block of the package. Each value child starts as an empty instance, so the IsNull
        ''' checks in WriteContentToStream always have an object to test.
        ''' </summary>
        Public Sub New()
            MyBase.New("head")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public iD As New DppId
        Public title As New dppTitle
        Public email As New dppEmail
        Public support As New dppSupport
        Public gauge As New dppGauge
        Public unknown9 As New dppUnknown9

        ''' <summary>
        ''' Uses the same peek-and-dispatch loop as the package. Every case assigns a new instance
        ''' before reading, so a repeated child replaces the earlier value rather than adding to it.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "id"
                        iD = New DppId
                        iD.ReadFromStream(childToken, stream)
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "email"
                        email = New dppEmail
                        email.ReadFromStream(childToken, stream)
                    Case "support"
                        support = New dppSupport
                        support.ReadFromStream(childToken, stream)
                    Case "gauge"
                        gauge = New dppGauge
                        gauge.ReadFromStream(childToken, stream)
                    Case "unknown9"
                        unknown9 = New dppUnknown9
                        unknown9.ReadFromStream(childToken, stream)
                    Case Else
                        ' Same error path as in the package: the failure is logged and the reader
                        ' jumps to the end of the underlying stream.
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Writes the children in the fixed order id, title, email, support, gauge, unknown9,
        ''' whatever order they had in the input. Any child whose IsNull is true is omitted.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not iD.IsNull Then iD.WriteToStream(stream, indent)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not email.IsNull Then email.WriteToStream(stream, indent)
            If Not support.IsNull Then support.WriteToStream(stream, indent)
            If Not gauge.IsNull Then gauge.WriteToStream(stream, indent)
            If Not unknown9.IsNull Then unknown9.WriteToStream(stream, indent)
        End Sub
    End Class

    ' cert section
    '  cert
    '    title
    '    email
    '    key
    '  endcert

    Public Class dppCert
        Inherits MstsParameter

        ''' <summary>
        ''' Certificate block with title, email and key. Its presence on output is controlled by the
        ''' parent package through the key.
        ''' </summary>
        Public Sub New()
            MyBase.New("cert")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public email As New dppEmail
        Public key As New dppKey

        ''' <summary>
        ''' Same dispatch loop as the head, limited to title, email and key. Any other child name
        ''' ends parsing of the whole input.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "email"
                        email = New dppEmail
                        email.ReadFromStream(childToken, stream)
                    Case "key"
                        key = New dppKey
                        key.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Emits title, email and key in that order, each only when IsNull is false.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not email.IsNull Then email.WriteToStream(stream, indent)
            If Not key.IsNull Then key.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Leaf element whose single string value follows its name inline. Like the other single-value
    ''' classes here, it returns False from HasContent.
    ''' </summary>
    Public Class DppId
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("id")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The id value. It is shared between head and profile, since both hold a DppId.
        ''' </summary>
        Public id As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reads the value straight after the name, with no child loop, so nothing nested under
            ' "id" is accepted.
            stream.ReadString(id)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(id)
        End Sub
    End Class

    ''' <summary>
    ''' Title holder shared by head, cert, profile, material, part, extrusions, extrusion, detail
    ''' level, detail object and draw part. Changing how it reads or writes affects all of them.
    ''' </summary>
    Public Class dppTitle
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("title")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public title As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' One string is read, matching the quoted form shown in the sample head above.
            stream.ReadString(title)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(title)
        End Sub
    End Class

    ''' <summary>
    ''' Email holder used by both head and cert.
    ''' </summary>
    Public Class dppEmail
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("email")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public email As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(email)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(email)
        End Sub
    End Class

    ''' <summary>
    ''' Support holder; its single string value is kept in the field named url.
    ''' </summary>
    Public Class dppSupport
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("support")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public url As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(url)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(url)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float, shown in the head sample as a decimal value.
    ''' </summary>
    Public Class dppGauge
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("gauge")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public gauge As New MstsFloat

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The float is read inline after the "gauge" name.
            stream.ReadFloat(gauge)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(gauge)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte. It is used both in the head and in each extrusion, under the same token
    ''' name.
    ''' </summary>
    Public Class dppUnknown9
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown9")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public unknown As New MstsByte("unknown")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(unknown)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(unknown)
        End Sub
    End Class

    ''' <summary>
    ''' Key holder for the cert. Unlike the other string holders, it is read as a run of byte values
    ''' rather than as one string.
    ''' </summary>
    Public Class dppKey
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("key")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public key As New MstsString

        ''' <summary>
        ''' Reads exactly 16 single-byte values, since the loop runs from 0 to 15. The text form of
        ''' each byte is joined with no separator into key.value.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim tempString As String = ""
            For count As Integer = 0 To 15
                ' A new MstsByte is created on every pass, so each iteration reads and converts
                ' its own value.
                Dim tempByte As New MstsByte("")
                stream.ReadByte(tempByte)
                tempString = tempString & tempByte.ToString
            Next
            key.value = tempString
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' The key goes back out as one string holding the joined text built during reading.
            stream.WriteString(key)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one unsigned integer. The package reads it under the "unknown2" token.
    ''' </summary>
    Public Class dppUnknown2
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown2")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public unknown As New MstsUint("unknown")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(unknown)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(unknown)
        End Sub
    End Class

    ''' <summary>
    ''' Profiles section: a leading count followed by any number of profile children, kept in input
    ''' order.
    ''' </summary>
    Public Class dppProfiles
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("profiles")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Count read ahead of the children. The loop below does not use it to decide how many
        ''' profiles to read.
        ''' </summary>
        Public num As New MstsUint
        Public profile As New List(Of dppProfile)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The count must be read before the child loop, because it sits inline after the
            ' section name. The loop then runs until the section ends, so the list length comes
            ' from the profile children actually present.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "profile"
                        ' A new dppProfile is created for each occurrence and appended, so
                        ' duplicate profiles are all kept.
                        Dim obj As New dppProfile()
                        obj.ReadFromStream(childToken, stream)
                        profile.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Writes every profile in list order without an IsNull check. The emptiness test happens
        ''' one level up, in the package.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            For Each prof As dppProfile In profile
                prof.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ' profile
    '  id 123
    '  title "A 330.dpk"

    Public Class dppProfile
        Inherits MstsParameter

        ''' <summary>
        ''' One profile: id, title and inherits as single values, plus materials, parts and
        ''' detail_levels as list sections.
        ''' </summary>
        Public Sub New()
            MyBase.New("profile")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public id As New DppId
        Public title As New dppTitle
        Public inherit As New dppInherits
        Public materials As New dppMaterials
        Public parts As New dppParts
        Public detail_levels As New dppDetailLevels

        ''' <summary>
        ''' id, title and inherits are replaced by fresh instances when repeated. materials, parts
        ''' and detail_levels are read into the instances created with the profile instead.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "id"
                        id = New DppId
                        id.ReadFromStream(childToken, stream)
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    ' No new instance is made here. A second "materials" child therefore appends
                    ' its material entries to the same list and reads its count into the same num.
                    Case "materials"
                        materials.ReadFromStream(childToken, stream)
                    Case "parts"
                        parts.ReadFromStream(childToken, stream)
                    Case "detail_levels"
                        detail_levels.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Single values are gated on IsNull. The three list sections are gated on their list
        ''' Count, so a section with zero entries is not written.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not id.IsNull Then id.WriteToStream(stream, indent)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            If materials.material.Count > 0 Then materials.WriteToStream(stream, indent)
            If parts.part.Count > 0 Then parts.WriteToStream(stream, indent)
            If detail_levels.detail_level.Count > 0 Then detail_levels.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Holds a reference to another element as a string value. Used by profile, materials,
    ''' material, part, extrusions, extrusion and detail level.
    ''' </summary>
    Public Class dppInherits
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("inherits")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public ref As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The reference is read as a string, even though the samples show it as a bare number.
            stream.ReadString(ref)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(ref)
        End Sub
    End Class

    ' materials section
    ' materials
    '  material
    '  endmaterial
    ' endmaterials

    Public Class dppMaterials
        Inherits MstsParameter

        ''' <summary>
        ''' Materials section. Besides its list, it can carry its own inherits child.
        ''' </summary>
        Public Sub New()
            MyBase.New("materials")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public inherit As New dppInherits
        Public material As New List(Of dppMaterial)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The leading count is read inline first. Material entries are then collected until
            ' the section ends, however many num says.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "material"
                        ' Each "material" child becomes a new dppMaterial appended to the list, so
                        ' input order is preserved.
                        Dim obj As New dppMaterial
                        obj.ReadFromStream(childToken, stream)
                        material.Add(obj)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' The inherits child is written ahead of all materials, wherever it appeared in the input.
        ''' The materials are then written unconditionally in list order.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            For Each mat As dppMaterial In material
                mat.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Full material record with nine optional value children. Its token names are lower-case, for
    ''' example "lightingidx" and "mipmaplodbias", and are matched exactly as written.
    ''' </summary>
    Public Class dppMaterial
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("material")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public inherit As New dppInherits
        Public shader As New dppShader
        Public filter As New dppFilter
        Public image As New dppImage
        Public lightingIdx As New dppLightingIdx
        Public atm As New dppAtm
        Public zbm As New dppZbm
        Public mipMapLodBias As New dppMipMapLodBias

        ''' <summary>
        ''' Each recognised child replaces its field with a new instance before reading, so the last
        ''' occurrence of a name wins.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case "shader"
                        shader = New dppShader
                        shader.ReadFromStream(childToken, stream)
                    Case "filter"
                        filter = New dppFilter
                        filter.ReadFromStream(childToken, stream)
                    Case "image"
                        image = New dppImage
                        image.ReadFromStream(childToken, stream)
                    Case "lightingidx"
                        lightingIdx = New dppLightingIdx
                        lightingIdx.ReadFromStream(childToken, stream)
                    Case "atm"
                        atm = New dppAtm
                        atm.ReadFromStream(childToken, stream)
                    Case "zbm"
                        zbm = New dppZbm
                        zbm.ReadFromStream(childToken, stream)
                    Case "mipmaplodbias"
                        mipMapLodBias = New dppMipMapLodBias
                        mipMapLodBias.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' The write order is fixed to title, inherits, shader, filter, image, lightingidx, atm,
        ''' zbm, mipmaplodbias, and any child whose IsNull is true is skipped.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            If Not shader.IsNull Then shader.WriteToStream(stream, indent)
            If Not filter.IsNull Then filter.WriteToStream(stream, indent)
            If Not image.IsNull Then image.WriteToStream(stream, indent)
            If Not lightingIdx.IsNull Then lightingIdx.WriteToStream(stream, indent)
            If Not atm.IsNull Then atm.WriteToStream(stream, indent)
            If Not zbm.IsNull Then zbm.WriteToStream(stream, indent)
            If Not mipMapLodBias.IsNull Then mipMapLodBias.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the material's shader as one string.
    ''' </summary>
    Public Class dppShader
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("shader")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public shader As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(shader)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(shader)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the material's filter as one string.
    ''' </summary>
    Public Class dppFilter
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("filter")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public filter As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(filter)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(filter)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the material's image as one string.
    ''' </summary>
    Public Class dppImage
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("image")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public image As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(image)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(image)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the only signed integer value in this file. It is read and written with the Sint
    ''' calls, not the Uint ones.
    ''' </summary>
    Public Class dppLightingIdx
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("lightingidx")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public idx As New MstsSint

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' ReadSint and WriteSint must stay paired, or the value's form would change on a round
            ' trip.
            stream.ReadSint(idx)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteSint(idx)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one unsigned integer for the material's "atm" child.
    ''' </summary>
    Public Class dppAtm
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("atm")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public atm As New MstsUint

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(atm)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(atm)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one unsigned integer for the material's "zbm" child.
    ''' </summary>
    Public Class dppZbm
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("zbm")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public zbm As New MstsUint

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(zbm)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(zbm)
        End Sub
    End Class

    ''' <summary>
    ''' Single-value element holding one float. Its element name passed to the base is
    ''' "mipmaplodbias".
    ''' </summary>
    Public Class dppMipMapLodBias
        Inherits MstsParameter

        ''' <summary>
        ''' Used only by dppMaterial, which matches this same lower-case token.
        ''' </summary>
        Public Sub New()
            MyBase.New("mipmaplodbias")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public bias As New MstsFloat

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(bias)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(bias)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float under the "uscale" token. It is used only inside an extrusion.
    ''' </summary>
    Public Class dppUscale
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("uscale")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public uscale As New MstsFloat

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(uscale)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(uscale)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float under the "vscale" token. It is used only inside an extrusion.
    ''' </summary>
    Public Class dppVscale
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("vscale")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public vscale As New MstsFloat

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(vscale)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(vscale)
        End Sub
    End Class

    ''' <summary>
    ''' The token uses underscores, "max_seg_len", and must match the extrusion's Select Case
    ''' literal exactly.
    ''' </summary>
    Public Class dppMaxSegLen
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("max_seg_len")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public maxSegLen As New MstsFloat

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(maxSegLen)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(maxSegLen)
        End Sub
    End Class

    ''' <summary>
    ''' Parts section: a leading count followed by part children in input order.
    ''' </summary>
    Public Class dppParts
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("parts")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public part As New List(Of dppPart)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Count first, then parts until the section ends. The number of entries kept does not
            ' depend on num.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "part"
                        Dim obj As New dppPart
                        obj.ReadFromStream(childToken, stream)
                        part.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Each part is written only when its IsNull is false. Parts for which it reports true
            ' are dropped from the output.
            For Each prt As dppPart In part
                If Not prt.IsNull Then prt.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ' parts section
    ' part
    '  title "fuselage"
    '  inherits 17

    Public Class dppPart
        Inherits MstsParameter

        ''' <summary>
        ''' One part: title, inherits, an unknown48 byte and an extrusions section.
        ''' </summary>
        Public Sub New()
            MyBase.New("part")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public inherit As New dppInherits
        Public unknown48 As New dppUnknown48
        Public extrusions As New dppExtrusions

        ''' <summary>
        ''' All four children are replaced by fresh instances when repeated, so a second
        ''' "extrusions" child discards the first one's list.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case "unknown48"
                        unknown48 = New dppUnknown48
                        unknown48.ReadFromStream(childToken, stream)
                    Case "extrusions"
                        extrusions = New dppExtrusions
                        extrusions.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' The extrusions section is gated on its list Count, so a part with no extrusion entries
        ''' writes no extrusions element.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            If Not unknown48.IsNull Then unknown48.WriteToStream(stream, indent)
            If extrusions.extrusion.Count > 0 Then extrusions.WriteToStream(stream, indent)
        End Sub
    End Class

    ' extrusions section
    '  extrusions
    '   title "unsorted"
    '   extrusion
    '  endextrusions

    Public Class dppExtrusions
        Inherits MstsParameter

        ''' <summary>
        ''' Extrusions section: count, optional title and inherits, then extrusion entries.
        ''' </summary>
        Public Sub New()
            MyBase.New("extrusions")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public title As New dppTitle
        Public inherit As New dppInherits
        Public extrusion As New List(Of dppExtrusion)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The count sits inline before any child. Title and inherits may come before, after or
            ' between extrusion entries.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case "extrusion"
                        ' Every "extrusion" occurrence is appended as a new object, so entries
                        ' keep their input order.
                        Dim obj As New dppExtrusion
                        obj.ReadFromStream(childToken, stream)
                        extrusion.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Title and inherits come first, whatever their position in the input, followed by each
        ''' extrusion whose IsNull is false.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            For Each xtru As dppExtrusion In extrusion
                If Not xtru.IsNull Then xtru.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ' extrusions section
    '   extrusion
    '    title "external partion"
    '    inherits 105
    '    material 0
    '    unknown41 1
    '    unknown9 15
    '    unknown36 0.000000
    '    unknown37 0.000000
    '    clear_vertices
    '    vertices
    '     num 4
    '	    vertex 0.030000 0.225000 0.015000
    '     	 point
    '      	    uv_Point 0.85003 0.43258
    '     	 endpoint
    '    	endvertex

    Public Class dppExtrusion
        Inherits MstsParameter

        ''' <summary>
        ''' One extrusion. Its seventeen child fields map to the tokens in the sample above and are
        ''' all created up front.
        ''' </summary>
        Public Sub New()
            MyBase.New("extrusion")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public inherit As New dppInherits
        Public material As New dppPartMaterial
        Public smoothGroup As New dppSmoothGroup
        Public unknown9 As New dppUnknown9
        Public uScale As New dppUscale
        Public vScale As New dppVscale
        Public maxSegLen As New dppMaxSegLen
        Public unknown36 As New dppUnknown36
        Public unknown37 As New dppUnknown37
        Public vertices As New dppVertices
        Public clearVertices As New dppClearVertices
        Public unknown46 As New dppUnknown46
        Public unknown47 As New dppUnknown47
        Public unknown48 As New dppUnknown48
        Public unknown49 As New dppUnknown49
        Public unknown50 As New dppUnknown50

        ''' <summary>
        ''' Apart from title and inherits, every case reads into the instance created with the
        ''' extrusion rather than a fresh one. A repeated child is therefore read again into the
        ''' same object.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case "material"
                        material.ReadFromStream(childToken, stream)
                    ' The token "unknown41" is stored in the field named smoothGroup. That class
                    ' passes the same token to its base, so the names on read and write agree.
                    Case "unknown41"
                        smoothGroup.ReadFromStream(childToken, stream)
                    Case "unknown46"
                        unknown46.ReadFromStream(childToken, stream)
                    Case "unknown9"
                        unknown9.ReadFromStream(childToken, stream)
                    Case "uscale"
                        uScale.ReadFromStream(childToken, stream)
                    Case "vscale"
                        vScale.ReadFromStream(childToken, stream)
                    Case "max_seg_len"
                        maxSegLen.ReadFromStream(childToken, stream)
                    Case "unknown36"
                        unknown36.ReadFromStream(childToken, stream)
                    Case "unknown37"
                        unknown37.ReadFromStream(childToken, stream)
                    ' clear_vertices carries one byte, read even though the sample shows the name
                    ' on its own line.
                    Case "clear_vertices"
                        clearVertices.ReadFromStream(childToken, stream)
                    Case "vertices"
                        vertices.ReadFromStream(childToken, stream)
                    Case "unknown47"
                        unknown47.ReadFromStream(childToken, stream)
                    Case "unknown48"
                        unknown48.ReadFromStream(childToken, stream)
                    Case "unknown49"
                        unknown49.ReadFromStream(childToken, stream)
                    Case "unknown50"
                        unknown50.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' The write order differs from the read order and from the sample. clear_vertices comes
        ''' right after inherits, and vertices is always last.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            If Not clearVertices.IsNull Then clearVertices.WriteToStream(stream, indent)
            If Not material.IsNull Then material.WriteToStream(stream, indent)
            If Not unknown9.IsNull Then unknown9.WriteToStream(stream, indent)
            If Not unknown36.IsNull Then unknown36.WriteToStream(stream, indent)
            If Not unknown37.IsNull Then unknown37.WriteToStream(stream, indent)
            If Not smoothGroup.IsNull Then smoothGroup.WriteToStream(stream, indent)
            If Not unknown46.IsNull Then unknown46.WriteToStream(stream, indent)
            If Not unknown47.IsNull Then unknown47.WriteToStream(stream, indent)
            If Not unknown48.IsNull Then unknown48.WriteToStream(stream, indent)
            If Not unknown49.IsNull Then unknown49.WriteToStream(stream, indent)
            If Not unknown50.IsNull Then unknown50.WriteToStream(stream, indent)
            If Not uScale.IsNull Then uScale.WriteToStream(stream, indent)
            If Not vScale.IsNull Then vScale.WriteToStream(stream, indent)
            If Not maxSegLen.IsNull Then maxSegLen.WriteToStream(stream, indent)
            ' Vertices are last so that the nested vertex blocks close the extrusion's content.
            If Not vertices.IsNull Then vertices.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Vertex list: a named count, then vertex children in order.
    ''' </summary>
    Public Class dppVertices
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("vertices")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Unlike the other list counts here, this MstsUint is given the label "num", which matches
        ''' the "num" line in the extrusion sample.
        ''' </summary>
        Public num As New MstsUint("num")
        Public vertex As New List(Of dppVertex)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The count is read before the loop, and the loop ends on the section end rather than
            ' after num vertices.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "vertex"
                        Dim obj As New dppVertex
                        obj.ReadFromStream(childToken, stream)
                        vertex.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Each vertex whose IsNull is false is written in list order.
            For Each vtex As dppVertex In vertex
                If Not vtex.IsNull Then vtex.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One vertex: three inline coordinates followed by optional point and break children.
    ''' </summary>
    Public Class dppVertex
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("vertex")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public x As New MstsFloat("x")
        Public y As New MstsFloat("y")
        Public z As New MstsFloat("z")
        Public point As New dppPoint
        Public break As New dppBreak

        ''' <summary>
        ''' Set only when a break child is read, and never cleared. A vertex built in code reports
        ''' False until it is filled from a stream that contains a break.
        ''' </summary>
        Private fBreak As Boolean = False
        Public ReadOnly Property isBreak() As Boolean
            Get
                Return fBreak
            End Get
        End Property

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The three coordinates must be read before the child loop, because they follow the
            ' vertex name inline, as in the sample's three numbers.
            stream.ReadFloat(x)
            stream.ReadFloat(y)
            stream.ReadFloat(z)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "point"
                        point = New dppPoint()
                        point.ReadFromStream(childToken, stream)
                    Case "break"
                        break = New dppBreak()
                        break.ReadFromStream(childToken, stream)
                        ' The flag is raised after the break has been read. The presence of the
                        ' child, not its byte value, is what makes isBreak true.
                        fBreak = True
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Coordinates come first, in x, y, z order, matching the read. Point and break follow only
        ''' when they hold a value.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(x)
            stream.WriteFloat(y)
            stream.WriteFloat(z)
            If Not point.IsNull Then point.WriteToStream(stream, indent)
            If Not break.IsNull Then break.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Point block of a vertex; its only child is a uv_Point.
    ''' </summary>
    Public Class dppPoint
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("point")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public uvPoint As New dppUvPoint

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    ' The token "uv_Point" has a capital P, as in the sample, and is matched
                    ' exactly as written.
                    Case "uv_Point"
                        uvPoint = New dppUvPoint()
                        uvPoint.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Only the uv pair is written, and only when IsNull is false.
            If Not uvPoint.IsNull Then uvPoint.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Marker child of a vertex that carries one byte. Reading it is what sets the parent's
    ''' isBreak.
    ''' </summary>
    Public Class dppBreak
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("break")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public break As New MstsByte("break")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(break)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        End Sub
    End Class

    ''' <summary>
    ''' Flag element of an extrusion that carries one byte under the token "clear_vertices".
    ''' </summary>
    Public Class dppClearVertices
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("clear_vertices")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public clear As New MstsByte("clear")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(clear)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        End Sub
    End Class

    ''' <summary>
    ''' Texture coordinate pair. u must be read and written before v, matching the two numbers in
    ''' the sample.
    ''' </summary>
    Public Class dppUvPoint
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("uv_Point")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public u As New MstsFloat("u")
        Public v As New MstsFloat("v")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(u)
            stream.ReadFloat(v)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(u)
            stream.WriteFloat(v)
        End Sub
    End Class

    ' detail_levels section
    ' detail_levels
    '  detail_level
    '   title "high 30.00 meter"
    '   inherits 108
    '   distance 30.000000
    '   quality 1
    '   objects
    '    object

    Public Class dppDetailLevels
        Inherits MstsParameter

        ''' <summary>
        ''' Detail levels section: count, then detail_level children in order.
        ''' </summary>
        Public Sub New()
            MyBase.New("detail_levels")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public detail_level As New List(Of dppDetailLevel)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The leading count is read first. Levels are then collected until the section ends,
            ' independent of num.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "detail_level"
                        Dim obj As New dppDetailLevel
                        obj.ReadFromStream(childToken, stream)
                        detail_level.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Each level whose IsNull is false is written in list order.
            For Each lev As dppDetailLevel In detail_level
                If Not lev.IsNull Then lev.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ' detail level section
    '  detail_level
    '   title "high 30.00 meter"
    '   inherits 108
    '   distance 30.000000
    '   quality 1
    '   objects
    '    object

    Public Class dppDetailLevel
        Inherits MstsParameter

        ''' <summary>
        ''' One detail level: title, inherits, distance, quality and an objects section.
        ''' </summary>
        Public Sub New()
            MyBase.New("detail_level")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public inherit As New dppInherits
        Public distance As New dppDistance
        Public quality As New dppQuality
        Public objects As New dppDetailObjects

        ''' <summary>
        ''' Every recognised child gets a fresh instance, so the last occurrence of each name is the
        ''' one kept.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "inherits"
                        inherit = New dppInherits
                        inherit.ReadFromStream(childToken, stream)
                    Case "distance"
                        distance = New dppDistance
                        distance.ReadFromStream(childToken, stream)
                    Case "quality"
                        quality = New dppQuality
                        quality.ReadFromStream(childToken, stream)
                    Case "objects"
                        objects = New dppDetailObjects
                        objects.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        ''' <summary>
        ''' Unlike the other nested sections, objects is gated on IsNull rather than on its list
        ''' Count.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not inherit.IsNull Then inherit.WriteToStream(stream, indent)
            If Not distance.IsNull Then distance.WriteToStream(stream, indent)
            If Not quality.IsNull Then quality.WriteToStream(stream, indent)
            If Not objects.IsNull Then objects.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float for a detail level's "distance", shown in the sample as a distance value.
    ''' </summary>
    Public Class dppDistance
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("distance")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The MstsFloat is labelled "float" rather than "distance". Only the constructor argument
        ''' differs from the field name.
        ''' </summary>
        Public distance As New MstsFloat("float")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(distance)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(distance)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte for a detail level's "quality".
    ''' </summary>
    Public Class dppQuality
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("quality")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public quality As New MstsByte("quality")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(quality)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(quality)
        End Sub
    End Class

    ''' <summary>
    ''' Objects section of a detail level: count, then object children.
    ''' </summary>
    Public Class dppDetailObjects
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("objects")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public objectList As New List(Of dppDetailObject)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The count is read inline first. Objects are then gathered until the section ends.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "object"
                        Dim obj As New dppDetailObject
                        obj.ReadFromStream(childToken, stream)
                        objectList.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Each object whose IsNull is false is written in list order.
            For Each obj As dppDetailObject In objectList
                If Not obj.IsNull Then obj.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ' Detail Object Section
    'parent (sometimes)

    Public Class dppDetailObject
        Inherits MstsParameter

        ''' <summary>
        ''' One detail object: title, optional parent, origin, two unknown values and a draw_parts
        ''' list.
        ''' </summary>
        Public Sub New()
            MyBase.New("object")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public parent As New DppParent
        Public unknown48 As New dppUnknown48
        Public unknown54 As New dppUnknown54
        Public draw_parts As New dppDrawParts
        Public origin As New dppOrigin

        ''' <summary>
        ''' Each child gets a fresh instance on read, including draw_parts, so a second draw_parts
        ''' section replaces the first.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name
                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "parent"
                        parent = New DppParent
                        parent.ReadFromStream(childToken, stream)
                    Case "origin"
                        origin = New dppOrigin
                        origin.ReadFromStream(childToken, stream)
                    Case "unknown48"
                        unknown48 = New dppUnknown48
                        unknown48.ReadFromStream(childToken, stream)
                    Case "unknown54"
                        unknown54 = New dppUnknown54
                        unknown54.ReadFromStream(childToken, stream)
                    Case "draw_parts"
                        draw_parts = New dppDrawParts
                        draw_parts.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub
        ''' <summary>
        ''' Written in the order title, parent, origin, unknown48, unknown54, which differs from the
        ''' field order. draw_parts is written only when its list is non-empty.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not parent.IsNull Then parent.WriteToStream(stream, indent)
            If Not origin.IsNull Then origin.WriteToStream(stream, indent)
            If Not unknown48.IsNull Then unknown48.WriteToStream(stream, indent)
            If Not unknown54.IsNull Then unknown54.WriteToStream(stream, indent)
            If draw_parts.drawList.Count > 0 Then draw_parts.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Parent reference of a detail object, held as a string.
    ''' </summary>
    Public Class DppParent
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("parent")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Built with two arguments, a label and an initial value, unlike the other string holders
        ''' here.
        ''' </summary>
        Public parent As New MstsString("parent", "")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(parent)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(parent)
        End Sub
    End Class

    ''' <summary>
    ''' Draw parts list of a detail object: count, then draw_part children.
    ''' </summary>
    Public Class dppDrawParts
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("draw_parts")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public num As New MstsUint
        Public drawList As New List(Of dppDrawPart)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The count comes first. Entries are then read until the section ends, independent of
            ' num.
            stream.ReadUint(num)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "draw_part"
                        Dim obj As New dppDrawPart
                        obj.ReadFromStream(childToken, stream)
                        drawList.Add(obj)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' Every draw part is written, with no IsNull check. The caller already skips the whole
            ' section when the list is empty.
            For Each obj As dppDrawPart In drawList
                obj.WriteToStream(stream, indent)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One draw part: a title and an unknown48 byte.
    ''' </summary>
    Public Class dppDrawPart
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("draw_part")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public title As New dppTitle
        Public unknown48 As New dppUnknown48

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            While Not stream.IsAtEnd(token)
                Dim childToken As MstsToken = stream.PeekStart()
                Select Case childToken.Name

                    Case "title"
                        title = New dppTitle
                        title.ReadFromStream(childToken, stream)
                    Case "unknown48"
                        unknown48 = New dppUnknown48
                        unknown48.ReadFromStream(childToken, stream)
                    Case Else
                        stream.errors.add(stream.Position, "Unexpected child '" & childToken.Name & "' for parameter '" & Name & "'" & vbCrLf & vbCrLf & "File:" & stream.GetFileName & vbCrLf & "Offset:" & stream.basestream.Position.ToString())
                        stream.Position = stream.basestream.Length
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub
        ''' <summary>
        ''' Title then unknown48, each only when IsNull is false.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not title.IsNull Then title.WriteToStream(stream, indent)
            If Not unknown48.IsNull Then unknown48.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Registers the token "material" just like dppMaterial, but holds only a string reference.
    ''' Inside an extrusion "material" maps here, while inside materials it maps to the full record.
    ''' </summary>
    Public Class dppPartMaterial
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("material")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public matId As New MstsString

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Read as a string, although the extrusion sample shows it as a bare number.
            stream.ReadString(matId)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(matId)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float under "unknown36", read inline inside an extrusion.
    ''' </summary>
    Public Class dppUnknown36
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown36")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public float As New MstsFloat("float")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(float)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(float)
        End Sub
    End Class

    Public Class dppUnknown37
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown37")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The second constructor argument is 0. Apart from that, reading and writing work like the
        ''' other single-float holders.
        ''' </summary>
        Public void As New MstsFloat("void", 0)

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(void)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(void)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte under the token "unknown41". The extrusion stores it in its smoothGroup
    ''' field.
    ''' </summary>
    Public Class dppSmoothGroup
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown41")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public group As New MstsByte("group")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(group)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(group)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte under "unknown46"; it appears only in an extrusion.
    ''' </summary>
    Public Class dppUnknown46
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown46")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public byte1 As New MstsByte("byte1")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(byte1)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(byte1)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte under "unknown47"; it appears only in an extrusion.
    ''' </summary>
    Public Class dppUnknown47
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown47")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public byte1 As New MstsByte("byte1")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(byte1)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(byte1)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one byte under "unknown48". It is shared by part, extrusion, detail object and draw
    ''' part, so a format change here affects all four.
    ''' </summary>
    Public Class dppUnknown48
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown48")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public byte1 As New MstsByte("byte1")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadByte(byte1)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteByte(byte1)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float under "unknown49"; it appears only in an extrusion.
    ''' </summary>
    Public Class dppUnknown49
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown49")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public float As New MstsFloat("float")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(float)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(float)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one float under "unknown50"; it appears only in an extrusion.
    ''' </summary>
    Public Class dppUnknown50
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown50")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public float As New MstsFloat("float")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(float)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(float)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one unsigned integer under "unknown54"; it appears only in a detail object.
    ''' </summary>
    Public Class dppUnknown54
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("unknown54")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public uint As New MstsUint("uint")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(uint)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(uint)
        End Sub
    End Class

    ''' <summary>
    ''' Origin of a detail object: four inline floats, with no nested children.
    ''' </summary>
    Public Class dppOrigin
        Inherits MstsParameter

        Public Sub New()
            MyBase.New("origin")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public x As New MstsFloat("x")
        Public y As New MstsFloat("y")
        Public z As New MstsFloat("z")
        Public float As New MstsFloat("float4")

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Read order is x, y, z, then the fourth float, and the write below uses the same
            ' order. Changing one without the other would shift every value on a round trip.
            stream.ReadFloat(x)
            stream.ReadFloat(y)
            stream.ReadFloat(z)
            stream.ReadFloat(float)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(x)
            stream.WriteFloat(y)
            stream.WriteFloat(z)
            stream.WriteFloat(float)
        End Sub
    End Class

End Class
