' Holds a shape alias set and a folder-wide registry of such sets. AliasesSet reads a title, a
' subfolder and any number of alias entries, storing each alias in a dictionary keyed by its
' lower-cased shape name. It writes them back in the same three-part order. Aliases loads every
' ".aliases" file in a folder through AliasesFile and answers whether a given set holds a shape.
Imports System.IO
Public Class AliasesSet
    Inherits MstsParameter
    Public Title As New AliasesTitle
    Public SubFolder As New AliasesSubFolder
    Public Items As New Dictionary(Of String, AliasesAlias)
    Public Sub New()
        MyBase.New("aliases")
    End Sub
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        While Not stream.IsAtEnd(Me.Token)
            Dim t1 As MstsToken = stream.PeekStart()
            Select Case t1.Name
                Case "title"
                    Title.ReadFromStream(t1, stream)
                Case "subfolder"
                    SubFolder.ReadFromStream(t1, stream)
                Case "alias"
                    Dim value As New AliasesAlias
                    value.ReadFromStream(t1, stream)
                    ' The key is the lower-cased shape name with its ".s" suffix, so a second
                    ' alias for the same shape in any letter case replaces the first.
                    Items(LCase(value.ShapeName.ToString)) = value
                Case Else
                    ' An unknown child stops the loop, leaving later entries unread.
                    ParserUnexpectedChild(t1, stream)
                    Exit Sub
            End Select
            stream.SkipWhiteSpace()

        End While

    End Sub
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        stream.WriteParameter(Title)
        stream.WriteParameter(SubFolder)
        ' Aliases are written in dictionary enumeration order, with the ".s" suffix added on read.
        ' Entries that collapsed onto one key on read appear only once.
        For Each value As AliasesAlias In Items.Values
            stream.WriteParameter(value)
        Next
    End Sub
    ''' <summary>
    ''' As the default property, set(shape) tests membership. The lookup is exact, so callers must
    ''' pass the lower-cased name with ".s"; checkAliasExists handles only the case.
    ''' </summary>
    Public Default ReadOnly Property Exists(ByVal shape As String) As Boolean
        Get
            Return Items.ContainsKey(shape)
        End Get
    End Property
    Public Class AliasesTitle
        Inherits MstsParameter
        Public Title As New MstsString("Title", "shapes")
        Public Sub New()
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
    Public Class AliasesSubFolder
        Inherits MstsParameter
        Public Folder As New MstsString("Folder", "")
        Public Sub New()
            MyBase.New("subfolder")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Folder)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Folder)
        End Sub
    End Class
    Public Class AliasesAlias
        Inherits MstsParameter
        Public ShapeName As New MstsString("ShapeName", "")
        Public AliasName As New MstsString("AliasName", "")
        Public Sub New()
            MyBase.New("alias")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(ShapeName)
            stream.ReadString(AliasName)
            ' In any letter case; for example, "tree" becomes "tree.s" while "tree.s" and
            ' "TREE.S" are left as they are.
            If LCase(Right(ShapeName.value, 2)) <> ".s" Then ShapeName.value &= ".s"
            If LCase(Right(AliasName.value, 2)) <> ".s" Then AliasName.value &= ".s"
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(ShapeName)
            stream.WriteString(AliasName)
        End Sub
    End Class
End Class
Public Class Aliases
    Public fList As New Dictionary(Of String, AliasesFile)
    Public Sub Load(ByVal aliasPath As String)
        ' Clearing first means a reload never mixes in sets from an earlier folder, and a missing
        ' folder leaves the registry empty.
        fList.Clear()
        If Directory.Exists(aliasPath) Then
            Dim diThisDir As New DirectoryInfo(aliasPath)
            Dim fiArr As FileInfo() = diThisDir.GetFiles()
            For Each fra As FileInfo In fiArr
                ' The match is case-sensitive, so a name ending in ".ALIASES" is skipped.
                If fra.Name.EndsWith(".aliases") Then
                    Dim afr As New AliasesFile
                    afr.Load(fra.FullName)
                    ' Sets are keyed by the set's Tag, and Dictionary.Add throws when a second
                    ' file yields the same key.
                    fList.Add(afr.aliases.Tag, afr)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' For example, "Tree.S" becomes "tree.s" and matches a stored key, but "tree" without the
    ''' suffix does not; an unknown aliasesId throws KeyNotFoundException.
    ''' </summary>
    Public Function checkAliasExists(ByVal aliasesId, ByVal shape) As Boolean
        shape = LCase(shape)
        Return fList(aliasesId).aliases.Exists(shape)
    End Function
End Class
