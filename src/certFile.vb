' Loads a compressed certificate file into cert. The file holds a 16-byte header carrying the
' uncompressed length, then deflate data, then a trailing 16-byte MD5 digest. Load inflates the
' data and passes it to LoadBinary, which parses it with DynCertReader, and getMd5 formats the
' stored digest.
Imports System.IO
Public Class certFile
    Public cert As New DynCert

    Private readStream As MstsStreamReader
    Private fFileName As String
    Private fFormat As String = "??" 'Defines the file format: UT=unicode text, UB= unicode binary, CT=compressed text, CB = compressed binary
    Private fMd5(15) As Byte

    ''' <summary>
    ''' Two lower-case hex digits per byte, so 0xAB gives "ab" and the whole digest gives 32
    ''' characters.
    ''' </summary>
    Function getMd5() As String
        Dim h As String = ""
        For i As Integer = 0 To fMd5.Length - 1
            h &= fMd5(i).ToString("X2")
        Next
        Return h.ToLower
    End Function
    Public Sub Load(ByVal filename As String)
        fFileName = filename
        Dim fstream As New FileStream(filename, FileMode.Open, FileAccess.Read)
        Dim b(1) As Byte

        fstream.Position = 8
        Dim bytes4(3) As Byte
        fstream.Read(bytes4, 0, 4)
        Dim BlockLen As UInt32 = BitConverter.ToUInt32(bytes4, 0)
        fstream.Position = 16
        ' The compressed data runs from byte 16 up to the last 16 bytes, which are read next into
        ' fMd5.
        Dim CBytes(CInt(fstream.Length - 16 - 16)) As Byte
        fstream.Read(CBytes, 0, CInt(fstream.Length - 16 - 16))
        fstream.Read(fMd5, 0, 16) ' md5

        'deflate cannot expand data by more than a factor of 1032
        If BlockLen > 0 AndAlso BlockLen <= Integer.MaxValue AndAlso BlockLen <= CLng(CBytes.Length) * 1032L Then
            Dim Bytes(CInt(BlockLen - 1)) As Byte
            Dim z As Zlib = New Zlib
            ' As in AceFile, cert is only replaced when the inflated size matches the stated
            ' length.
            If z.DeCompressBytes(CBytes, CInt(BlockLen), Bytes) = BlockLen Then
                LoadBinary(filename, Bytes)
            End If
        End If

        fstream.Close()
    End Sub
    Public Sub LoadBinary(ByVal fileName As String, ByVal bytes() As Byte)
        cert = New DynCert
        readStream = New DynCertReader()
        readStream.OpenReadBytes(fileName, "-"c, vbNullChar, bytes)
        Dim t As MstsToken = readStream.PeekStart()
        Try
            readStream.ReadParameter(t, cert)
            ' Errors the reader recorded while parsing are shown together in one message.
            If readStream.errors.errorList.Count > 0 Then MsgBox(readStream.errors.getErrorText)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        readStream.closeRead()
    End Sub
End Class
