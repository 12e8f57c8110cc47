''' <summary>
''' Builds a track path as an ordered list of straight and curved items and totals their length. Add
''' pads with zero-size dummy items, steered by the fNum counter, so that over the first four
''' positions straights sit at even indices and curves at odd ones. AddStraight, AddCurve and
''' AddSkew append without padding. Length sums Items afresh on every read.
''' </summary>
Public Class DynTrackPath
    '
    'Class to assemble and disassemble curved track path
    '
    Public Class DynTrackPathItem
        'Structure to hold one element of a curved track path (curve or straight)

        Public SectionIdx As UInt32
        Public Size As Single
        Public Angle As Single
        Public Skew As Single
        Private fCurveFlag As Boolean

        Public Sub New(ByVal curveFlag As Boolean, _
                       ByVal aSectionIdx As UInt32, _
                       ByVal aSize As Single, _
                       ByVal anAngle As Single, _
                       Optional ByVal aSkew As Single = 0.0)
            SectionIdx = aSectionIdx
            Size = aSize
            Angle = anAngle
            Skew = aSkew
            fCurveFlag = curveFlag
        End Sub

        Public ReadOnly Property isCurve()
            Get
                Return fCurveFlag
            End Get
        End Property

    End Class

    Public Items As New List(Of DynTrackPathItem)
    ''' <summary>
    ''' Counts items placed by Add, AddStraight and AddCurve, dummies included, but not by AddSkew;
    ''' Add reads it to decide on padding, so items put into the public Items list directly are not
    ''' counted.
    ''' </summary>
    Private fNum As Integer = 0

    Public ReadOnly Property Length() As Single
        Get
            ' Assigning Nothing sets the Single result to 0, so an empty path has length 0.
            Length = Nothing
            For Each anItem In Items
                If anItem.isCurve Then
                    ' A curve takes Size as radius and Angle in degrees: radius 100 and angle 90
                    ' give 2π·100/360·90 ≈ 157.08. Dummies have size 0 and add nothing.
                    Length += 2 * Math.PI * anItem.Size / 360.0 * anItem.Angle
                Else
                    Length += anItem.Size
                End If
            Next
        End Get
    End Property


    '
    ' Functions to assemble curved track structure
    '

    ' Add a section with given attributes in order
    Public Sub Add(ByVal aSectionIdx As UInt32, _
                   ByVal aSize As Single, _
                   ByVal anAngle As Single)

        'Add a dummy (in case we change from curve to straight)
        If anAngle <> 0.0 Then
            ' A curve must land at an odd count, so at count 0 or 2 a dummy straight with
            ' SectionIdx UInt32.MaxValue goes in first; a first curve on an empty path yields
            ' [dummy straight, curve] and fNum 2. Counts of 4 and above are never padded.
            If fNum = 0 Or fNum = 2 Then
                Items.Add(New DynTrackPathItem(False, UInt32.MaxValue, 0.0, 0.0))
                fNum += 1
            End If
            'Add the item
            fNum += 1
            Items.Add(New DynTrackPathItem(True, aSectionIdx, aSize, anAngle))
        End If
        If anAngle = 0.0 Then
            ' Mirror case: a straight at count 1 or 3 is preceded by a dummy curve of size and
            ' angle 0.
            If fNum = 1 Or fNum = 3 Then
                Items.Add(New DynTrackPathItem(True, UInt32.MaxValue, 0.0, 0.0))
                fNum += 1
            End If
            'Add the Item
            Items.Add(New DynTrackPathItem(False, aSectionIdx, aSize, 0.0))
            fNum += 1
        End If
    End Sub

    Public Sub AddStraight(ByVal aSize As Single)
        ' Nothing gives SectionIdx 0 and Angle 0 here.
        Items.Add(New DynTrackPathItem(False, Nothing, aSize, Nothing))
        fNum += 1
    End Sub

    Public Sub AddSkew(ByVal aSize As Single, ByVal anAngle As Single)
        ' The angle is stored as Skew on a straight item with Angle 0; fNum is not advanced, so
        ' Add's padding does not see skew items.
        Items.Add(New DynTrackPathItem(False, Nothing, aSize, Nothing, anAngle))
    End Sub

    Public Sub AddCurve(ByVal aSize As Single, ByVal anAngle As Single)
        Items.Add(New DynTrackPathItem(True, Nothing, aSize, anAngle))
        fNum += 1
    End Sub

End Class
