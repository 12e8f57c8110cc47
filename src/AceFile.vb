' Loads a texture file into texture by sniffing its header, then hands the payload bytes to a text
' or binary reader that parses them into a fresh MstsTexture. Load picks the path from the first
' two bytes and a marker byte, and records the detected format in fFormat. It also remembers the
' file name, so SaveUnicode and SaveBinary write back to it when given no name. readStream holds
' whichever reader the last load used.
Imports System.IO
Public Class AceFile
    Public texture As New MstsTexture

    Private readStream As MstsStreamReader
    Private fFileName As String
    Private fFormat As String = "??" 'Defines the file format: UT=unicode text, UB= unicode binary, CT=compressed text, CB = compressed binary

    Public Sub Load(ByVal filename As String)
        fFileName = filename
        Dim fstream As New FileStream(filename, FileMode.Open, FileAccess.Read)
        Try
            'Read first two bytes to get type
            Dim b(1) As Byte
            b(0) = CByte(fstream.ReadByte())
            b(1) = CByte(fstream.ReadByte())

            'Determine if compressed or uncompressed
            If b(0) = 255 And b(1) = 254 Then
                fstream.Position = 16
                Dim lastbyte As Integer = fstream.ReadByte()
                Select Case lastbyte
                    Case 64 '"@" - Unicode
                        ' The unicode reader gets the whole file from byte 0, with the mark and
                        ' header included.
                        fstream.Position = 0
                        Dim bytes(CInt(fstream.Length - 1)) As Byte
                        fstream.Read(bytes, 0, CInt(fstream.Length))
                        LoadUnicode(filename, bytes)
                        fFormat = "UT"
                    Case 70 '"F" - compressed
                        fFormat = "CT"
                    Case Else
                        fFormat = "??"
                End Select
            ElseIf b(0) = 83 And b(1) = 73 Then
                fstream.Position = 7
                Dim lastbyte As Integer = fstream.ReadByte()
                Select Case lastbyte
                    Case 64 ' "@" - binary
                        ' The binary reader gets everything after the 16-byte header.
                        fstream.Position = 16
                        Dim bytes(CInt(fstream.Length - 16 - 1)) As Byte
                        fstream.Read(bytes, 0, CInt(fstream.Length - 16))
                        LoadBinary(filename, bytes)
                        fFormat = "UB"
                    Case 70 ' "F" - compressed binary
                        fFormat = "CB"
                        ' The UInt32 at offset 8, in machine byte order, is the uncompressed
                        ' length, and the deflate data starts after the 16-byte header.
                        fstream.Position = 8
                        Dim bytes4(3) As Byte
                        fstream.Read(bytes4, 0, 4)
                        Dim BlockLen As UInt32 = BitConverter.ToUInt32(bytes4, 0)
                        fstream.Position = 16
                        Dim CBytes(CInt(fstream.Length - 16 - 1)) As Byte
                        fstream.Read(CBytes, 0, CInt(fstream.Length - 16))
                        'deflate cannot expand data by more than a factor of 1032
                        If BlockLen > 0 AndAlso BlockLen <= Integer.MaxValue AndAlso BlockLen <= CLng(CBytes.Length) * 1032L Then
                            Dim Bytes(CInt(BlockLen - 1)) As Byte
                            Dim z As Zlib = New Zlib
                            ' The texture is only replaced when the inflated size equals the
                            ' stated length exactly.
                            If z.DeCompressBytes(CBytes, CInt(BlockLen), Bytes) = BlockLen Then
                                LoadBinary(filename, Bytes)
                            End If
                        End If

                    Case Else
                End Select
            Else
                MsgBox("Unknown format for file '" & filename & "'")
            End If
            'get size
            'compressed: 4 bytes unint type at offst 8 contains signed uint32 length uncompressed
        Finally
            ' Runs on any exit, including an exception from reading or decompressing, so the file
            ' handle is released.
            fstream.Close()
        End Try
    End Sub
    Public Sub LoadUnicode(ByVal fileName As String, ByVal bytes() As Byte)
        ' The texture is replaced before parsing, and an exception while parsing is shown in a
        ' message box, after which the texture stays empty or partly filled.
        texture = New MstsTexture
        readStream = New MstsUniReader
        readStream.OpenReadBytes(fileName, "s"c, "1"c, bytes)
        Try
            Dim token As MstsToken = readStream.PeekStart()
            readStream.ReadParameter(token, texture)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        readStream.closeRead()
    End Sub
    ''' <summary>
    ''' Mirrors LoadUnicode with the binary reader; for the compressed form the bytes are the
    ''' inflated block rather than the file contents.
    ''' </summary>
    Public Sub LoadBinary(ByVal fileName As String, ByVal bytes() As Byte)
        texture = New MstsTexture
        readStream = New MstsBinReader
        readStream.OpenReadBytes(fileName, "s"c, "1"c, bytes)
        Try
            Dim token As MstsToken = readStream.PeekStart()
            readStream.ReadParameter(token, texture)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        readStream.closeRead()
    End Sub

    ''' <summary>
    ''' An empty name means the name given to the last Load.
    ''' </summary>
    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        If fileName = "" Then fileName = fFileName
        Dim writeStream As New MstsUniWriter
        writeStream.WriteHeader("s"c, "1"c)
        writeStream.WriteParameter(texture)
        writeStream.WriteCrLf()
        writeStream.WriteToFile(fileName)
    End Sub
    Public Sub SaveBinary(Optional ByVal filename As String = "")
        If filename = "" Then filename = fFileName
        Dim writestream As New MstsBinWriter
        writestream.WriteHeader("s"c, "1"c)
        writestream.WriteParameter(texture)
        ' Compress runs after all content is written and before the file is created, so SaveBinary
        ' output is always passed through Compress.
        writestream.Compress()
        writestream.WriteToFile(filename)
    End Sub
End Class
