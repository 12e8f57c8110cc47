''' <summary>
''' Loads a hand-written tsection.dat that mixes TrackSections and TrackShapes with _INFO and _SKIP
''' blocks and a TrackObstacles block. It then saves the result, loads the saved file again and runs
''' the same CheckTsection on both loads, so the save and the load must agree on every checked
''' value.
''' </summary>
Public Class TrackSectionTests

    <Fact>
    Public Sub TsectionLoadsSkipsInfoAndSavesBack()
        Dim folder As String = NewFolder()
        Dim t As String = vbTab
        ' The _INFO and _SKIP lines hold nested brackets and quoted text, so skipping them means
        ' stepping over the inner brackets to find where each one ends.
        Dim file As String = WriteUnicode(folder, "tsection.dat",
            "SIMISA@@@@@@@@@@JINX0T0t______", "",
            "_INFO ( Track sections for the ( lake ) line )",
            "_SKIP ( ""Made by hand"" sizes ( in metres ) )",
            "TrackSections ( 40000",
            t & "TrackSection ( 1",
            t & t & "SectionSize ( 1.5 5 )",
            t & ")",
            t & "TrackSection ( 2",
            t & t & "SectionSize ( 1.5 10 )",
            t & ")",
            t & "TrackSection ( 9",
            t & t & "SectionSize ( 1.5 0 )",
            t & t & "SectionCurve ( 500 -2.5 )",
            t & ")",
            ")",
            "TrackObstacles ( 1 ( ""kept out"" ) )",
            "TrackShapes ( 40000",
            t & "TrackShape ( 10",
            t & t & "FileName ( A1t10mStrt.s )",
            t & t & "NumPaths ( 1 )",
            t & t & "SectionIdx ( 1 0 0 0 0 2 )",
            t & ")",
            t & "TrackShape ( 30",
            t & t & "FileName ( A1tPnt5dLft.s )",
            t & t & "NumPaths ( 2 )",
            t & t & "SectionIdx ( 1 0 0 0 0 9 )",
            t & t & "SectionIdx ( 2 -2.5 0 0 0 1 2 )",
            t & t & "MainRoute ( 1 )",
            t & t & "ClearanceDist ( 9 )",
            t & ")",
            ")")
        Dim tsection As New TsectionFile
        ' A block it does not know is skipped, and the load ends.
        Assert.True(System.Threading.Tasks.Task.Run(Sub() tsection.LoadUnicode(file)).Wait(TimeSpan.FromSeconds(30)))
        CheckTsection(tsection)
        Dim saved As String = Path.Combine(folder, "saved.dat")
        tsection.SaveUnicode(saved)
        Dim text As String = System.IO.File.ReadAllText(saved, System.Text.Encoding.Unicode)
        ' Skipped blocks are not written back.
        Assert.DoesNotContain("_INFO", text)
        Assert.DoesNotContain("_SKIP", text)

        Dim back As New TsectionFile
        back.LoadUnicode(saved)
        CheckTsection(back)
    End Sub

    Private Shared Sub CheckTsection(ByVal tsection As TsectionFile)
        Dim sections = tsection.TrackSections.TrackSection
        ' Sections are listed in file order, so index 1 is section 2 and index 2 is section 9.
        Assert.Equal({1UI, 2UI, 9UI}, sections.Select(Function(s) s.SectionId.value).ToArray)
        Assert.Equal(10.0F, sections(1).SectionSize.Length.value)
        ' A straight section with no SectionCurve leaves that field null.
        Assert.True(sections(1).SectionCurve.IsNull)
        Assert.Equal(500.0F, sections(2).SectionCurve.Radius.value)
        Assert.Equal(-2.5F, sections(2).SectionCurve.Angle.value)

        Dim shapes = tsection.TrackShapes.TrackShape
        Assert.Equal(2, shapes.Count)
        Assert.Equal("A1t10mStrt.s", shapes(0).FileName.FileName.value)
        ' TrackShape 10 has no MainRoute block, so that field is null.
        Assert.True(shapes(0).MainRoute.IsNull)
        Dim points = shapes(1)
        Assert.Equal(30UI, points.ShapeId.value)
        Assert.Equal(2UI, points.NumPaths.Paths.value)
        Assert.Equal(2, points.SectionIdx.Count)
        ' In SectionIdx ( 2 -2.5 0 0 0 1 2 ) the first number counts the section ids and X is
        ' -2.5. After three more numbers come the ids 1 and 2.
        Assert.Equal(-2.5F, points.SectionIdx(1).X.value)
        Assert.Equal({1UI, 2UI}, points.SectionIdx(1).Sections.Select(Function(s) s.value).ToArray)
        Assert.Equal(1UI, points.MainRoute.Path.value)
        Assert.Equal(9.0F, points.ClearanceDist.Distance.value)
    End Sub

End Class
