' Loads a file of top-level blocks into two public collections and writes those collections back
' out. LoadUnicode resets both collections and remembers the path. It then walks the blocks by
' name, parsing TrackSections and TrackShapes into the fields and skipping every other block.
' SaveUnicode writes a header and the two collections, using the remembered path when no name is
' given.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Public Class TsectionFile

    Public TrackSections As MstsTrackSections = New MstsTrackSections()
    Public TrackShapes As MstsTrackShapes = New MstsTrackShapes

    Private readStream As MstsStreamReader
    Private writeStream As MstsStreamWriter
    Private fFileName As String



    Public Sub LoadUnicode(ByVal fileName As String)
        ' Fresh collections keep a second load from mixing with data from an earlier one.
        TrackSections = New MstsTrackSections()
        TrackShapes = New MstsTrackShapes()
        fFileName = fileName

        readStream = New MstsUniReader

        readStream.OpenRead(fileName, "F"c, "0"c)

        ' The loop stops two positions short of the stream end; with Length 100 it ends once
        ' Position reaches 98.
        Do While readStream.Position < readStream.basestream.Length - 2
            Dim tok As MstsToken = readStream.PeekStart
            Select Case tok.Name
                ' These blocks, and any other than the two below, are skipped and not stored, so
                ' SaveUnicode does not write them back.
                Case "_info", "_skip"
                    tok = readStream.ReadStart
                    readStream.SkipBlock()
                    readStream.ReadEnd(tok)
                Case "TrackSections"
                    readStream.ReadParameter(tok, TrackSections)
                Case "TrackShapes"
                    readStream.ReadParameter(tok, TrackShapes)
                Case Else
                    tok = readStream.ReadStart
                    readStream.SkipBlock()
                    readStream.ReadEnd(tok)
            End Select
            ' Whitespace between blocks is consumed here, so the next peek and the loop test see
            ' the following block or the end.
            readStream.SkipWhiteSpace()
        Loop

        readStream.Close()

    End Sub

    Public Sub SaveUnicode(Optional ByVal fileName As String = "")

        ' fFileName is set only by LoadUnicode, so without a prior load this fallback leaves the
        ' name Nothing.
        If fileName = "" Then
            fileName = fFileName
        End If

        writeStream = New MstsUniWriter

        writeStream.WriteHeader("F"c, "0"c)
        writeStream.WriteParameter(TrackSections)
        writeStream.WriteParameter(TrackShapes)

        writeStream.WriteToFile(fileName)

    End Sub


End Class

Public Class VectorList
    Public Vector As New List(Of VectorItem)()
End Class

Public Class VectorItem
    Public TileX As Integer = 0
    Public TileY As Integer
    Public X As Single = 0
    Public Y As Single = 0
    Public Z As Single = 0
    Public Ry As Single = 0

End Class
