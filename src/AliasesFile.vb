''' <summary>
''' Reads an aliases file into aliases only when the file starts with the UTF-16 byte order mark. It
''' writes the set back as unicode text with the same "-" header type, defaulting to the loaded file
''' name.
''' </summary>
Public Class AliasesFile
    Public aliases As New AliasesSet

    Private fFileName As String

    Public Sub Load(ByVal filename As String)
        fFileName = filename
        Dim fstream As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
        'Read first two bytes to get type
        Dim intch As Integer = fstream.ReadByte()
        Dim intch2 As Integer = fstream.ReadByte()
        If intch = 255 And intch2 = 254 Then
            fstream.Close()
            LoadUnicode(filename)
        Else
            fstream.Close()
            'must be ascii type
        End If
    End Sub
    Public Sub LoadUnicode(ByVal fileName As String)
        aliases = New AliasesSet
        Dim r As New MstsUniReader
        r.OpenRead(fileName, "-"c, vbNullChar)
        Dim token As MstsToken = r.PeekStart
        r.ReadParameter(token, aliases)
        r.closeRead()
    End Sub
    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        If fileName = "" Then fileName = fFileName
        Dim w As New MstsUniWriter
        w.WriteHeader("-"c, vbNullChar)
        w.WriteParameter(aliases)
        w.WriteCrLf()
        w.WriteToFile(fileName)
    End Sub
End Class
