Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Xunit

''' <summary>
''' The toolpaths here span X 0..20 at Y 0, so with margin 5 the stock is X -5..25 by Y -5..5,
''' split into 300 by 100 cells of 0.1; nodes lie on multiples of 0.1.
''' </summary>
Public Class CutViewHeightmapTests

    Private Shared Function Stock(lines As String(), Optional toolType As CutToolType = CutToolType.Flat,
                                  Optional profiles As Dictionary(Of Integer, ToolCutProfile) = Nothing,
                                  Optional diameter As Double = 4) As (Builder As GCodeGeometryBuilder, Map As CutViewHeightmap)
        Dim b As New GCodeGeometryBuilder()
        b.Build(lines.ToList())
        Return (b, New CutViewHeightmap(b.BoundsMin, b.BoundsMax, 5, diameter, Colors.Tan, toolType, 90, profiles))
    End Function

    Private Shared Sub ApplyUpTo(s As (Builder As GCodeGeometryBuilder, Map As CutViewHeightmap), upToLine As Integer)
        s.Map.ApplySegments(s.Builder.CutSegments, s.Builder.CutSegmentLineMap, upToLine)
    End Sub

    Private Shared Function Meshes(map As CutViewHeightmap) As (Vert As MeshGeometry3D, Tool As MeshGeometry3D)
        Dim vert As MeshGeometry3D = Nothing, tool As MeshGeometry3D = Nothing
        map.BuildMeshes(vert, tool)
        Return (vert, tool)
    End Function

    ''' <summary>The surface height at each (x, y) node: the highest mesh position there.</summary>
    Private Shared Function Heights(map As CutViewHeightmap, ParamArray xy As Double()) As Double()
        Dim m = Meshes(map)
        Dim all = m.Vert.Positions.Concat(m.Tool.Positions).ToList()
        Return Enumerable.Range(0, xy.Length \ 2).Select(
            Function(k) Math.Round(all.Where(Function(p) Math.Abs(p.X - xy(2 * k)) < 0.000001 AndAlso Math.Abs(p.Y - xy(2 * k + 1)) < 0.000001).Max(Function(p) p.Z), 9)).ToArray()
    End Function

    ''' <summary>Signed volume enclosed by the triangles; positive when they face outward.</summary>
    Private Shared Function Volume(ParamArray meshes As MeshGeometry3D()) As Double
        Dim v = 0.0
        For Each m In meshes
            For t = 0 To m.TriangleIndices.Count - 1 Step 3
                Dim a = m.Positions(m.TriangleIndices(t)) - New Point3D()
                Dim b = m.Positions(m.TriangleIndices(t + 1)) - New Point3D()
                Dim c = m.Positions(m.TriangleIndices(t + 2)) - New Point3D()
                v += Vector3D.DotProduct(a, Vector3D.CrossProduct(b, c)) / 6
            Next
        Next
        Return v
    End Function

    <Fact>
    Public Sub FlatCut_LowersTheClosedStockToItsZAlongItsPath_AndNotBeyondItsRadius()
        Dim s = Stock({"G1 Z-1", "X20"})
        Dim uncut = Meshes(s.Map)
        Assert.Equal(0, uncut.Tool.Positions.Count)
        ' 30 x 10 x 1: the top is Z 0 and the bottom BoundsMin.Z, -1.
        Assert.Equal(300, Volume(uncut.Vert, uncut.Tool), 6)

        ApplyUpTo(s, Integer.MaxValue)

        Assert.Equal({-1.0, -1, 0, -1, 0}, Heights(s.Map, 10, 0, 10, 1.9, 10, 2.1, 21.9, 0, 22.1, 0))
        Dim cut = Meshes(s.Map)
        Assert.All(cut.Tool.Positions, Sub(p) Assert.True(p.Z >= -1 - 0.000000001))
        ' About a 24 x 4 slot with round ends, 92.6, give or take half a cell around its edge.
        Assert.InRange(300 - Volume(cut.Vert, cut.Tool), 89.0, 96.0)
    End Sub

    <Fact>
    Public Sub ToolShapes_BallnoseAndVBitCutShallowerOffTheAxis_AndAFineToolStillLeavesATrace()
        Dim ball = Stock({"G1 Z-1", "X20"}, CutToolType.Ballnose)
        ApplyUpTo(ball, Integer.MaxValue)
        ' r = 2: at 1.2 off the axis, -1 + 2 - Sqrt(4 - 1.44) = -0.6.
        Assert.Equal({-1, -0.6, 0}, Heights(ball.Map, 10, 0, 10, 1.2, 10, 2.1))

        Dim vee = Stock({"G1 Z-1", "X20"}, CutToolType.VBit)
        ApplyUpTo(vee, Integer.MaxValue)
        ' 90°: the underside rises 1 for each unit off the axis, so it leaves the stock at 1.
        Assert.Equal({-1, -0.5, 0}, Heights(vee.Map, 10, 0, 10, 0.5, 10, 1.5))

        ' A 0.01 tool 0.03 from the nearest row of nodes: only that row is cut.
        Dim fine = Stock({"G0 Y-1", "G1 Y-0.97 Z-1", "X20"}, diameter:=0.01)
        ApplyUpTo(fine, Integer.MaxValue)
        Assert.Equal({-1.0, 0}, Heights(fine.Map, 10, -1, 10, -0.9))
    End Sub

    <Fact>
    Public Sub ToolProfiles_CutEachSegmentWithItsOwnToolNumber()
        Dim profiles As New Dictionary(Of Integer, ToolCutProfile) From {{7, New ToolCutProfile With {.Diameter = 1}}}
        Dim s = Stock({"T7 G1 Z-1", "X8", "G0 Z1", "T1 G0 X12", "G1 Z-1", "X20"}, profiles:=profiles)
        ApplyUpTo(s, Integer.MaxValue)

        ' Tool 7 is 1 wide; tool 1 has no profile and cuts with the 4 mm default.
        Assert.Equal({-1.0, 0, -1}, Heights(s.Map, 4, 0.3, 4, 1.5, 16, 1.5))
    End Sub

    <Fact>
    Public Sub ApplySegments_GoesOnForward_StartsAgainWhenScrubbedBack_AndInvalidateCacheUncuts()
        Dim s = Stock({"G1 Z-1", "X10", "X20"})

        ApplyUpTo(s, 1)
        Assert.Equal({-1.0, 0}, Heights(s.Map, 5, 0, 15, 0))
        ApplyUpTo(s, 2)
        Assert.Equal({-1.0, -1}, Heights(s.Map, 5, 0, 15, 0))
        ApplyUpTo(s, 0)
        Assert.Equal({-1.0, 0, 0}, Heights(s.Map, 0, 0, 5, 0, 15, 0))

        s.Map.InvalidateCache()
        Assert.Equal(0, Meshes(s.Map).Tool.Positions.Count)
        ApplyUpTo(s, 2)
        Assert.Equal({-1.0, -1}, Heights(s.Map, 5, 0, 15, 0))
    End Sub

    <Fact>
    Public Sub CreateModel_ShowsTheStockInItsColour_AndTheMachinedSurfaceDarker()
        Dim s = Stock({"G1 Z-1", "X20"})
        s.Map.StockColor = Color.FromRgb(200, 100, 50)
        Dim m = Meshes(s.Map)

        Dim parts = DirectCast(s.Map.CreateModel(m.Vert, m.Tool), Model3DGroup).Children.Cast(Of GeometryModel3D)().ToList()

        Assert.Same(m.Vert, parts(0).Geometry)
        Assert.Same(m.Tool, parts(1).Geometry)
        Assert.Equal(Color.FromRgb(200, 100, 50), DirectCast(DirectCast(parts(0).Material, DiffuseMaterial).Brush, SolidColorBrush).Color)
        Assert.Equal(Color.FromRgb(140, 70, 35), DirectCast(DirectCast(parts(1).BackMaterial, DiffuseMaterial).Brush, SolidColorBrush).Color)
    End Sub

End Class
