''' <summary>
''' Loads and saves one shape block through MstsUniReader and MstsUniWriter. LoadUnicode opens the
''' file, peeks the first header and lets MstsShapeData read itself. SaveUnicode writes a header,
''' the block and a trailing CR LF.
''' </summary>
Public Class ShapeDataFile
    Public shapeData As MstsShapeData
    Private readStream As MstsStreamReader
    Private fFileName As String
    ''' <summary>
    ''' Returns the name stored inside the shape block; after loading, this is the one read from the
    ''' file, not the path.
    ''' </summary>
    ReadOnly Property GetFileName() As String
        Get
            Return shapeData.FileName.value
        End Get
    End Property

    Sub New(ByVal filename As String)
        MyBase.New()
        'Maak een MSTS shape aan
        shapeData = New MstsShapeData(filename)
    End Sub


    Public Sub LoadUnicode(ByVal fileName As String)
        fFileName = fileName
        'Maak een MSTS shape aan
        shapeData = New MstsShapeData(fileName)
        readStream = New MstsUniReader
        readStream.OpenRead(fileName, "t"c, "0"c)
        'Lees het shape bestand in
        Dim t As MstsToken = readStream.PeekStart
        readStream.ReadParameter(t, shapeData)

    End Sub

    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        ' Without an argument, saves to the path last loaded. fFileName is set only by
        ' LoadUnicode.
        If fileName = "" Then fileName = fFileName
        Dim writeStream As New MstsUniWriter
        writeStream.WriteHeader("t"c, "0"c)
        'Schrijf het shape bestand terug
        writeStream.WriteParameter(shapeData)
        writeStream.WriteCrLf()
        writeStream.WriteToFile(fileName)
        writeStream.Close()
    End Sub

End Class
