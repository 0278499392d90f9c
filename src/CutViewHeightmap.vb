Imports System.Windows.Media
Imports System.Windows.Media.Media3D
''' <summary>
''' A block of stock kept as a grid of node heights, from which cut segments remove material. The
''' stock covers the toolpath bounds in X and Y widened by the margin; its top is Z 0, the work
''' surface, and its bottom is BoundsMin.Z, at least 1 unit below the top.
''' </summary>
Public Class CutViewHeightmap

    ''' <summary>The longer side of the stock is split into this many cells.</summary>
    Private Const MaxCells As Integer = 300
    Private Const Top As Double = 0

    Private ReadOnly _originX As Double
    Private ReadOnly _originY As Double
    Private ReadOnly _cellSize As Double
    Private ReadOnly _cellsX As Integer
    Private ReadOnly _cellsY As Integer
    Private ReadOnly _bottom As Double
    Private ReadOnly _heights(,) As Double
    Private ReadOnly _endmillDiam As Double
    Private ReadOnly _toolType As CutToolType
    Private ReadOnly _vBitAngle As Double

    ''' <summary>How many segments are already cut into the heights, and up to which line.</summary>
    Private _appliedCount As Integer
    Private _appliedLine As Integer

    Public Property StockColor As Color
    ''' <summary>Per-tool shapes by tool number; tools missing here cut with the constructor's tool.</summary>
    Public Property ToolProfiles As Dictionary(Of Integer, ToolCutProfile)

    Public Sub New(boundsMin As Point3D, boundsMax As Point3D, margin As Double, endmillDiam As Double,
                   stockColor As Color, toolType As CutToolType, vBitAngle As Double,
                   Optional toolProfiles As Dictionary(Of Integer, ToolCutProfile) = Nothing)
        _originX = boundsMin.X - margin
        _originY = boundsMin.Y - margin
        Dim sizeX = boundsMax.X - boundsMin.X + 2 * margin
        Dim sizeY = boundsMax.Y - boundsMin.Y + 2 * margin
        Dim longer = Math.Max(sizeX, sizeY)
        _cellSize = If(longer > 0, longer / MaxCells, 1.0)
        _cellsX = Math.Max(1, CInt(Math.Ceiling(sizeX / _cellSize - 0.000001)))
        _cellsY = Math.Max(1, CInt(Math.Ceiling(sizeY / _cellSize - 0.000001)))
        _bottom = Math.Min(boundsMin.Z, Top - 1)
        ReDim _heights(_cellsX, _cellsY)
        _endmillDiam = endmillDiam
        _toolType = toolType
        _vBitAngle = vBitAngle
        Me.StockColor = stockColor
        Me.ToolProfiles = toolProfiles
        InvalidateCache()
    End Sub

    ''' <summary>Brings back the uncut stock with no segment applied.</summary>
    Public Sub InvalidateCache()
        For i = 0 To _cellsX
            For j = 0 To _cellsY
                _heights(i, j) = Top
            Next
        Next
        _appliedCount = 0
        _appliedLine = -1
    End Sub

    ''' <summary>
    ''' Cuts with every segment whose line is at or before upToLine, going on from the segments
    ''' already applied. A line below the last call's starts again from the uncut stock.
    ''' </summary>
    Public Sub ApplySegments(segments As List(Of GCodeGeometryBuilder.LineSegment3D), lineMap As List(Of Integer), upToLine As Integer)
        If upToLine < _appliedLine Then InvalidateCache()
        _appliedLine = upToLine
        While _appliedCount < segments.Count AndAlso lineMap(_appliedCount) <= upToLine
            CutSegment(segments(_appliedCount))
            _appliedCount += 1
        End While
    End Sub

    ''' <summary>Sweeps the segment's tool from P1 to P2 in steps of at most half a cell.</summary>
    Private Sub CutSegment(seg As GCodeGeometryBuilder.LineSegment3D)
        ' A tool whose tip stays at or above the top cuts nothing.
        If seg.P1.Z >= Top AndAlso seg.P2.Z >= Top Then Exit Sub
        Dim diam = _endmillDiam, toolType = _toolType, angle = _vBitAngle
        If ToolProfiles IsNot Nothing AndAlso ToolProfiles.ContainsKey(seg.ToolNumber) Then
            Dim p = ToolProfiles(seg.ToolNumber)
            diam = p.Diameter : toolType = p.ToolType : angle = p.VBitAngle
        End If
        Dim r = diam / 2
        Dim tanHalf = Math.Tan(angle / 2 * Math.PI / 180)
        Dim lengthXY = Math.Sqrt((seg.P2.X - seg.P1.X) ^ 2 + (seg.P2.Y - seg.P1.Y) ^ 2)
        Dim steps = Math.Max(1, CInt(Math.Ceiling(lengthXY / (_cellSize / 2))))
        For s = 0 To steps
            Dim t = s / steps
            Dim x = seg.P1.X + (seg.P2.X - seg.P1.X) * t
            Dim y = seg.P1.Y + (seg.P2.Y - seg.P1.Y) * t
            Dim z = seg.P1.Z + (seg.P2.Z - seg.P1.Z) * t
            For i = Math.Max(0, CInt(Math.Floor((x - r - _originX) / _cellSize))) To Math.Min(_cellsX, CInt(Math.Ceiling((x + r - _originX) / _cellSize)))
                For j = Math.Max(0, CInt(Math.Floor((y - r - _originY) / _cellSize))) To Math.Min(_cellsY, CInt(Math.Ceiling((y + r - _originY) / _cellSize)))
                    Dim d = Distance(i, j, x, y)
                    If d <= r Then Lower(i, j, z + Underside(toolType, r, tanHalf, d))
                Next
            Next
            ' The node nearest the centre is always cut, so a tool finer than a cell leaves a trace.
            Dim ni = CInt(Math.Round((x - _originX) / _cellSize)), nj = CInt(Math.Round((y - _originY) / _cellSize))
            If ni >= 0 AndAlso ni <= _cellsX AndAlso nj >= 0 AndAlso nj <= _cellsY Then
                Dim d = Distance(ni, nj, x, y)
                Lower(ni, nj, If(d <= r, z + Underside(toolType, r, tanHalf, d), z))
            End If
        Next
    End Sub

    ''' <summary>Distance in XY from node (i, j) to (x, y).</summary>
    Private Function Distance(i As Integer, j As Integer, x As Double, y As Double) As Double
        Return Math.Sqrt((_originX + i * _cellSize - x) ^ 2 + (_originY + j * _cellSize - y) ^ 2)
    End Function

    ''' <summary>Height of the tool's underside above its tip at distance d from its axis.</summary>
    Private Shared Function Underside(toolType As CutToolType, r As Double, tanHalf As Double, d As Double) As Double
        Select Case toolType
            Case CutToolType.Ballnose : Return r - Math.Sqrt(r * r - d * d)
            Case CutToolType.VBit : Return d / tanHalf
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Lowers a node to the given height, never raising it and never below the bottom.</summary>
    Private Sub Lower(i As Integer, j As Integer, height As Double)
        height = Math.Max(height, _bottom)
        If height < _heights(i, j) Then _heights(i, j) = height
    End Sub

    ''' <summary>
    ''' toolMesh gets the machined surface: every grid quad with a corner below the top. vertMesh
    ''' gets the rest of the closed block: the uncut top quads, the four sides down to the bottom,
    ''' and the bottom. Faces point out of the stock.
    ''' </summary>
    Public Sub BuildMeshes(ByRef vertMesh As MeshGeometry3D, ByRef toolMesh As MeshGeometry3D)
        vertMesh = New MeshGeometry3D()
        toolMesh = New MeshGeometry3D()
        For i = 0 To _cellsX - 1
            For j = 0 To _cellsY - 1
                Dim mesh = If(_heights(i, j) < Top OrElse _heights(i + 1, j) < Top OrElse
                              _heights(i + 1, j + 1) < Top OrElse _heights(i, j + 1) < Top, toolMesh, vertMesh)
                AddQuad(mesh, Node(i, j), Node(i + 1, j), Node(i + 1, j + 1), Node(i, j + 1))
            Next
        Next
        For i = 0 To _cellsX - 1
            AddQuad(vertMesh, Base(i, 0), Base(i + 1, 0), Node(i + 1, 0), Node(i, 0))
            AddQuad(vertMesh, Base(i + 1, _cellsY), Base(i, _cellsY), Node(i, _cellsY), Node(i + 1, _cellsY))
        Next
        For j = 0 To _cellsY - 1
            AddQuad(vertMesh, Base(0, j + 1), Base(0, j), Node(0, j), Node(0, j + 1))
            AddQuad(vertMesh, Base(_cellsX, j), Base(_cellsX, j + 1), Node(_cellsX, j + 1), Node(_cellsX, j))
        Next
        AddQuad(vertMesh, Base(0, 0), Base(0, _cellsY), Base(_cellsX, _cellsY), Base(_cellsX, 0))
    End Sub

    Private Function Node(i As Integer, j As Integer) As Point3D
        Return New Point3D(_originX + i * _cellSize, _originY + j * _cellSize, _heights(i, j))
    End Function

    Private Function Base(i As Integer, j As Integer) As Point3D
        Return New Point3D(_originX + i * _cellSize, _originY + j * _cellSize, _bottom)
    End Function

    ''' <summary>Adds a quad as two triangles, counter-clockwise seen from its front.</summary>
    Private Shared Sub AddQuad(mesh As MeshGeometry3D, a As Point3D, b As Point3D, c As Point3D, d As Point3D)
        Dim n = mesh.Positions.Count
        For Each p In {a, b, c, d}
            mesh.Positions.Add(p)
        Next
        For Each k In {0, 1, 2, 0, 2, 3}
            mesh.TriangleIndices.Add(n + k)
        Next
    End Sub

    ''' <summary>The stock: vertMesh in StockColor and the machined surface in a darker shade of it.</summary>
    Public Function CreateModel(vertMesh As MeshGeometry3D, toolMesh As MeshGeometry3D) As Model3D
        Dim group As New Model3DGroup()
        group.Children.Add(StockPart(vertMesh, StockColor))
        group.Children.Add(StockPart(toolMesh, Color.FromRgb(CByte(StockColor.R * 0.7), CByte(StockColor.G * 0.7), CByte(StockColor.B * 0.7))))
        Return group
    End Function

    Private Shared Function StockPart(mesh As MeshGeometry3D, c As Color) As GeometryModel3D
        Dim material As New DiffuseMaterial(New SolidColorBrush(c))
        Return New GeometryModel3D(mesh, material) With {.BackMaterial = material}
    End Function

End Class
