''' <summary>
''' A fresh folder for each test's files, and the UTF-16 files the simulator writes.
''' </summary>
Public Module TestFiles
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "welvotia-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes text as UTF-16 with the FF FE mark, lines ending in CR LF.
    ''' </summary>
    Public Function WriteUnicode(ByVal folder As String, ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(folder, name)
        System.IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf, System.Text.Encoding.Unicode)
        Return file
    End Function

    ''' <summary>
    ''' A binary block as the binary readers read it: id, length, an empty tag, then the content.
    ''' </summary>
    Public Function Block(ByVal id As UInteger, ByVal ParamArray content()() As Byte) As Byte()
        Dim body() As Byte = content.SelectMany(Function(c) c).ToArray
        Return BitConverter.GetBytes(id).Concat(BitConverter.GetBytes(CUInt(body.Length + 1))).Concat({CByte(0)}).Concat(body).ToArray
    End Function

    ''' <summary>
    ''' Compresses data the way the simulator's files hold it, in zlib form.
    ''' </summary>
    Public Function Packed(ByVal data() As Byte) As Byte()
        Dim bytes() As Byte = data.ToArray
        Dim compressor As New Zlib
        compressor.CompressBytes(bytes, Nothing)
        Return bytes
    End Function
End Module
