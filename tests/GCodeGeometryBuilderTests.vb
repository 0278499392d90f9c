Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Xunit

''' <summary>
''' Each test runs GCodeGeometryBuilder.Build on a short inline program and checks the segments,
''' line maps, ranges or colours that result. Line numbers in the maps are 0-based indices into the
''' given lines.
''' </summary>
Public Class GCodeGeometryBuilderTests

    Private Shared Function Build(ParamArray lines As String()) As GCodeGeometryBuilder
        Dim b As New GCodeGeometryBuilder()
        b.Build(lines.ToList())
        Return b
    End Function

    ''' <summary>
    ''' Each coordinate is compared to 9 decimal places, because arc and merged points come from
    ''' floating-point maths and need not match exactly.
    ''' </summary>
    Private Shared Sub AssertPoint(x As Double, y As Double, z As Double, actual As Point3D)
        Assert.Equal(x, actual.X, 9)
        Assert.Equal(y, actual.Y, 9)
        Assert.Equal(z, actual.Z, 9)
    End Sub

    <Fact>
    Public Sub Build_SplitsRapidsAndCuts_WithLineMapsCountingEveryLine()
        ' Comments and blank lines still count as lines, so LineCount is 6 and the map values 2, 3
        ' and 5 are the indices of the moving lines among all lines.
        Dim b = Build("(comment)", "", "G0 X10", "G1 Y5", "; note", "Y8")

        Assert.Equal(6, b.LineCount)
        Dim rapid = Assert.Single(b.RapidSegments)
        Assert.True(rapid.IsRapid)
        AssertPoint(10, 0, 0, rapid.P2)
        Assert.Equal({2}, b.RapidSegmentLineMap.ToArray())
        Assert.Equal(2, b.CutSegments.Count)
        ' The first cut starts where the rapid ended. "Y8" has no G word, yet it cuts because G1
        ' from the line before carries over.
        AssertPoint(10, 0, 0, b.CutSegments(0).P1)
        AssertPoint(10, 8, 0, b.CutSegments(1).P2)
        Assert.Equal({3, 5}, b.CutSegmentLineMap.ToArray())
    End Sub

    <Fact>
    Public Sub Build_AppliesPackedLowerCaseWordsInLineOrder_AndCarriesModesOver()
        ' X10 comes before G91, so it is absolute; the next line is relative and still G1.
        Dim b = Build("g1x10g91", "x5y-2", "G90 X1")

        Assert.Equal(3, b.CutSegments.Count)
        AssertPoint(10, 0, 0, b.CutSegments(0).P2)
        AssertPoint(15, -2, 0, b.CutSegments(1).P2)
        AssertPoint(1, -2, 0, b.CutSegments(2).P2)
    End Sub

    <Fact>
    Public Sub Build_CoordinatesBeforeAnyMotionOnlyMoveTheStart_AndARepeatedPositionAddsNothing()
        ' The first line has no motion mode yet, so it only sets the start (5, 5, 2). Bounds take
        ' segment end points only, so the one cut's end (6, 5, 2) is both minimum and maximum.
        Dim b = Build("X5 Y5 Z2", "G1 X6", "X6", "G0 X6")

        Dim cut = Assert.Single(b.CutSegments)
        AssertPoint(5, 5, 2, cut.P1)
        Assert.Empty(b.RapidSegments)
        AssertPoint(6, 5, 2, b.BoundsMin)
        AssertPoint(6, 5, 2, b.BoundsMax)
    End Sub

    <Fact>
    Public Sub Arc_QuarterByIJ_IsSplitByArcLength_AndEndsOnTheEndPoint()
        ' Centre (10,0), r = 10, clockwise from 180° to 90°: 15.71 units, so 16 pieces.
        Dim b = Build("G2 X10 Y10 I10 J0")

        Assert.Equal(16, b.CutSegments.Count)
        Assert.All(b.CutSegmentLineMap, Sub(line) Assert.Equal(0, line))
        AssertPoint(0, 0, 0, b.CutSegments(0).P1)
        ' Piece 7 is the eighth of 16, so it ends half way round at 135° about (10, 0): (10 −
        ' 10·√0.5, 10·√0.5).
        AssertPoint(10 - 10 * Math.Sqrt(0.5), 10 * Math.Sqrt(0.5), 0, b.CutSegments(7).P2)
        AssertPoint(10, 10, 0, b.CutSegments(15).P2)
    End Sub

    ''' <summary>
    ''' The direction picks the side: G2 puts the centre at (5, -12) and G3 at (5, 12), and every
    ''' piece end must lie 13 from it.
    ''' </summary>
    <Theory>
    <InlineData("G2", -12)>
    <InlineData("G3", 12)>
    Public Sub Arc_ByR_TakesTheShortArcAboutTheCentreForItsDirection(motion As String, centreY As Double)
        ' Chord 10, R13: the centre lies 12 off the chord's midpoint, and the short arc spans
        ' 2 * atan(5 / 12) = 0.7896 rad, 10.26 units, so 11 pieces.
        Dim b = Build(motion & " X10 Y0 R13")

        Assert.Equal(11, b.CutSegments.Count)
        For Each seg In b.CutSegments
            Assert.Equal(13, (seg.P2 - New Point3D(5, centreY, 0)).Length, 9)
        Next
        AssertPoint(10, 0, 0, b.CutSegments(10).P2)
    End Sub

    <Fact>
    Public Sub Arc_ClosedByIJ_IsAFullCircle_AndAHelixRisesEvenly()
        ' r = 5 all the way round: 31.4 units, so 32 pieces, each 4 / 32 higher.
        Dim b = Build("G3 X0 Y0 Z4 I5 J0")

        Assert.Equal(32, b.CutSegments.Count)
        For k = 0 To 31
            ' ZDepth follows the end's Z. After piece k the helix has risen (k + 1) · 4 / 32 = (k
            ' + 1) / 8.
            Assert.Equal((k + 1) / 8, b.CutSegments(k).P2.Z, 9)
            Assert.Equal((k + 1) / 8, b.CutSegments(k).ZDepth, 9)
        Next
        ' Piece 15 ends half way round, opposite the start across the centre (5, 0), at X 10 and Z
        ' 2.
        AssertPoint(10, 0, 2, b.CutSegments(15).P2)
        AssertPoint(0, 0, 4, b.CutSegments(31).P2)
    End Sub

    <Fact>
    Public Sub Arc_WithRTooSmallForItsChord_IsOneStraightCut()
        ' R4 gives a diameter of 8, shorter than the chord of 10, so no centre exists and the move
        ' is cut straight.
        Dim cut = Assert.Single(Build("G2 X10 Y0 R4").CutSegments)

        AssertPoint(0, 0, 0, cut.P1)
        AssertPoint(10, 0, 0, cut.P2)
    End Sub

    <Fact>
    Public Sub Ranges_BoundsTakeEndPointsWithRapids_ZAndSTakeCutsOnly()
        Dim b = Build("G0 X-5 Y20 Z10", "G1 Z-2 S0", "G1 X5 S300", "G1 X7 Z-1 S500", "G0 Z15 S900")

        AssertPoint(-5, 20, -2, b.BoundsMin)
        AssertPoint(7, 20, 15, b.BoundsMax)
        Assert.Equal(-2, b.MinZ)
        Assert.Equal(-1, b.MaxZ)
        Assert.Equal(300, b.MinS)
        Assert.Equal(500, b.MaxS)
        Assert.Equal({0}, b.ToolNumbers.ToArray())
        Assert.Equal(New KeyValuePair(Of Integer, Integer)(0, 0), Assert.Single(b.ToolChangeMap))
    End Sub

    <Fact>
    Public Sub Ranges_WithoutMotion_GiveTheDefaultBoxAndToolEntry()
        Dim b = Build("(only a comment)", "X5")

        AssertPoint(0, 0, 0, b.BoundsMin)
        AssertPoint(100, 100, 10, b.BoundsMax)
        Assert.Equal(0, b.MinZ)
        Assert.Equal(0, b.MaxZ)
        Assert.Equal(0, b.MinS)
        Assert.Equal(0, b.MaxS)
        Assert.Empty(b.ToolNumbers)
        Assert.Equal(New KeyValuePair(Of Integer, Integer)(0, 0), Assert.Single(b.ToolChangeMap))
        Assert.False(b.IsLaserJob)
    End Sub

    <Fact>
    Public Sub IsLaserJob_NeedsOneToolAndS_AndVaryingSOrAFlatZRange()
        ' The first job varies S with one tool and the second has one flat Z of -0.5, so both
        ' count as laser jobs. The third has a single S over varying Z, and the fourth has two
        ' tools, so neither does.
        Assert.True(Build("G1 X1 S100", "X2 S200", "Z-5").IsLaserJob)
        Assert.True(Build("G1 X1 Z-0.5 S100", "X5").IsLaserJob)
        Assert.False(Build("G1 Z-3 S100", "Z-1").IsLaserJob)
        Assert.False(Build("T1", "G1 X1 S100", "T2", "G1 X2 S200").IsLaserJob)
    End Sub

    <Fact>
    Public Sub Decimation_MergesCollinearPiecesUpTo50_EndingAtATurnOrAnSChange()
        ' 100,001 cuts of 1 unit: two along X, then a turn to Y, then a change of S.
        Dim lines As New List(Of String) From {"G1 X1 S100", "X2", "Y1", "Y2 S200"}
        For k = 3 To 99999
            lines.Add("Y" & k)
        Next
        Dim b As New GCodeGeometryBuilder()
        b.Build(lines)

        AssertPoint(0, 0, 0, b.CutSegments(0).P1)
        ' The two X pieces merge into one cut, which the turn to Y ends; "Y1" stays alone because
        ' the S change follows it.
        AssertPoint(2, 0, 0, b.CutSegments(0).P2)
        AssertPoint(2, 1, 0, b.CutSegments(1).P2)
        ' The S200 piece and the 49 after it make 50 units; "Y52" on line 53 starts the next.
        AssertPoint(2, 1, 0, b.CutSegments(2).P1)
        AssertPoint(2, 51, 0, b.CutSegments(2).P2)
        AssertPoint(2, 101, 0, b.CutSegments(3).P2)
        ' Each merged cut maps to the line of its first piece, so the map stays as long as the
        ' segment list.
        Assert.Equal({0, 2, 3, 53}, b.CutSegmentLineMap.Take(4).ToArray())
        Assert.Equal(b.CutSegments.Count, b.CutSegmentLineMap.Count)
        AssertPoint(2, 99999, 0, b.CutSegments.Last().P2)
    End Sub

    <Fact>
    Public Sub GetPositionAndToolAtLine_TakeTheLastSegmentAndChangeAtOrBeforeTheLine()
        Dim b = Build("(start)", "G0 X5", "T1 G1 X8", "G1 Y4", "T2", "T3")

        AssertPoint(0, 0, 0, b.GetPositionAtLine(0))
        AssertPoint(5, 0, 0, b.GetPositionAtLine(1))
        AssertPoint(8, 0, 0, b.GetPositionAtLine(2))
        AssertPoint(8, 4, 0, b.GetPositionAtLine(10))
        Assert.Equal(1, b.GetToolAtLine(0))
        Assert.Equal(1, b.GetToolAtLine(3))
        Assert.Equal(2, b.GetToolAtLine(4))
        Assert.Equal(3, b.GetToolAtLine(10))

        ' A cut and a rapid on one line: the cut's end wins.
        b.CutSegmentLineMap = New List(Of Integer) From {1, 3}
        AssertPoint(8, 0, 0, b.GetPositionAtLine(1))
    End Sub

    <Fact>
    Public Sub Colors_RunThroughTheirStops_ClampOutsideTheRange_AndAreFixedForAFlatRange()
        Dim b = Build("G1 Z-10 S100", "G1 Z0 S300")

        ' Depth runs blue at MinZ -10, green at the midpoint -5 and red at MaxZ 0. S runs through
        ' three stops from 100 to 300, and values outside either range take the end colour.
        Assert.Equal(Color.FromRgb(0, 0, 255), b.GetDepthColor(-10))
        Assert.Equal(Color.FromRgb(0, 0, 255), b.GetDepthColor(-20))
        Assert.Equal(Color.FromRgb(0, 255, 0), b.GetDepthColor(-5))
        Assert.Equal(Color.FromRgb(255, 0, 0), b.GetDepthColor(0))
        Assert.Equal(Color.FromRgb(255, 0, 0), b.GetDepthColor(5))
        Assert.Equal(Color.FromRgb(255, 255, 180), b.GetSColor(100))
        Assert.Equal(Color.FromRgb(255, 255, 180), b.GetSColor(0))
        Assert.Equal(Color.FromRgb(255, 140, 0), b.GetSColor(200))
        Assert.Equal(Color.FromRgb(180, 0, 0), b.GetSColor(300))

        ' One cut makes MinZ equal MaxZ and MinS equal MaxS, so each colour becomes a fixed one.
        Dim flat = Build("G1 X1 Z-1 S50")
        Assert.Equal(Colors.LimeGreen, flat.GetDepthColor(-1))
        Assert.Equal(Color.FromRgb(220, 80, 40), flat.GetSColor(50))
    End Sub

End Class
