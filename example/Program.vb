''' <summary>
''' Generates a track shape: loads the profile folder, builds a path from the command line, and
''' writes the shape as compressed binary and as text.
''' Usage: WelvoTia.Example.exe folder package.profile output straight|radius:angle ...
''' A plain number is a straight of that length; radius:angle is a curve, the angle in degrees,
''' both of the same sign: 100:10 curves left, -100:-10 right.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: WelvoTia.Example.exe folder package.profile output straight|radius:angle ... (left 100:10, right -100:-10)")
            Return 1
        End If
        Dim packages As New ProfilePackages
        packages.Load(args(0))
        Dim profile As Profile = packages.GetProfileByRef(args(1))
        Dim path As New DynTrackPath
        For Each item As String In args.Skip(3)
            Dim values() As Single = item.Split(":"c).Select(Function(v) Single.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray
            If values.Length = 1 Then
                path.AddStraight(values(0))
            Else
                path.AddCurve(values(0), values(1))
            End If
        Next
        Dim generator As New ShapeGenerator
        Dim shape As ShapeFile = generator.GenerateShape(profile, path, args(1))
        Dim binaryFile As String = args(2) & ".s"
        Dim textFile As String = args(2) & "-text.s"
        shape.SaveBinary(binaryFile)
        shape.SaveUnicode(textFile)

        Console.WriteLine("Profile " & args(1) & " along " & path.Length.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " m")
        For Each level In shape.shape.lod_controls.lod_control(0).distance_levels.distance_level.Values
            Dim triangles As Integer = 0
            For Each subObject In level.sub_objects.sub_object.Values
                triangles += subObject.primitives.VertexCount
            Next
            Console.WriteLine("lod " & level.distance_level_header.dlevel_selection.distance.value & " m: " & level.sub_objects.sub_object.Count & " sub-objects, " & triangles & " triangles")
        Next
        For Each file As String In {binaryFile, textFile}
            Dim written As New ShapeFile
            written.Load(file)
            Console.WriteLine(file & ": " & written.shape.points.pointList.Count & " points, " & written.shape.matrices.matrix.Count & " matrices")
        Next
        Return 0
    End Function
End Module
