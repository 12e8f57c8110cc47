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
End Module
