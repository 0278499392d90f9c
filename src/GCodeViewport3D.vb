#Region "Imports"

Imports HelixToolkit.Wpf
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes

#End Region

''' <summary>
''' A self-contained Helix Toolkit 3D viewport specialized for G-Code toolpath visualization.
''' Manages rapid lines, cut lines (grouped by tool), progressive tracking, work envelope,
''' and axis indicators.
''' </summary>
Public Class GCodeViewport3D
    Inherits UserControl

#Region "View Presets"
    Public Enum ViewPreset
        Top
        Front
        Right
        Isometric
    End Enum
#End Region

#Region "Viewport Objects"

    Private WithEvents _viewport As HelixViewport3D

    ' --- Rapid line visuals (single batch) ---
    Private _rapidLines As LinesVisual3D

    ' --- Cut lines: grouped by tool number, then by color within tool ---
    Private _cutLines As New List(Of LinesVisual3D)
    Private _completedTrailLines As LinesVisual3D

    ' --- Per-tool tracking data ---
    Private _toolCutLines As New Dictionary(Of Integer, List(Of LinesVisual3D))
    Private _toolVisibility As New Dictionary(Of Integer, Boolean)
    Private _toolColors As New Dictionary(Of Integer, Color)  ' color key per tool
    Private _isLaserMode As Boolean = False
    Private _isCutViewActive As Boolean = False

    ' --- Geometry builder reference ---
    Private _builder As GCodeGeometryBuilder
    Private _cutSegmentPoints As Point3DCollection

    ' --- Trail tracking state ---
    Private _trailLineIndex As Integer = -1

    ' --- Visual style ---
    Private _machineSizeX As Double = 0
    Private _machineSizeY As Double = 0
    Private _wcoX As Double = 0
    Private _wcoY As Double = 0
    Private _wcoZ As Double = 0
    Private _showRapids As Boolean = True
    Private _showGrid As Boolean = True

    ' --- Work envelope (wireframe box) ---
    Private _workEnvelope As BoundingBoxWireFrameVisual3D

    ' --- Grid lines ---
    Private _gridLines As GridLinesVisual3D
    Private _axisLength As Double = 20

    ' --- Machine bed outline (rectangle) ---
    Private _machineBedOutline As LinesVisual3D

    ' --- Axis indicators (X/Y/Z) ---
    Private _toolpathGroup As ModelVisual3D      ' Group for all line-like objects that can be translated
    Private _toolpathTransform As TranslateTransform3D 'Translate transform for moving line objects with WCO
    Private _axisX As ArrowVisual3D
    Private _axisY As ArrowVisual3D
    Private _axisZ As ArrowVisual3D
    Private _axisLabelX As BillboardTextVisual3D
    Private _axisLabelY As BillboardTextVisual3D
    Private _axisLabelZ As BillboardTextVisual3D

    ' --- Lighting ---
    Private _ambientLight As AmbientLight
    Private _headLight As DirectionalLight
    Private _topLight As DirectionalLight
    Private _lightGroup As Model3DGroup
#End Region

#Region "Hover Highlight"

    Private _highlightLine As LinesVisual3D
    Private _hoveredSegmentIndex As Integer = -1
    ''' <summary>
    ''' Time of the last hover hit test, used to space out the scans.
    ''' </summary>
    Private _lastHitTestTime As DateTime = DateTime.MinValue

#End Region

#Region "Dimmed trail"
    ' Dimmed trail (unexecuted segments)
    Private _dimmedCutLines As New List(Of LinesVisual3D)
    Private _dimmedRapidLines As LinesVisual3D
#End Region

#Region "Cut View"

    Private _cutViewEnabled As Boolean = False
    Private _cutViewModel As ModelVisual3D
    Private _cutViewHeightmap As CutViewHeightmap
    Private _cutViewEndmillDiam As Double = 4.0
    Private _cutViewMargin As Double = 5.0
    Private _cutViewColor As Color = Color.FromRgb(210, 190, 160)
    Private _cutViewToolType As CutToolType = CutToolType.Flat
    Private _cutViewVBitAngle As Double = 90.0

    ''' <summary>Per-tool cutting profiles for tool-based material removal.</summary>
    Private _cutViewToolProfiles As Dictionary(Of Integer, ToolCutProfile)

#End Region

#Region "Tool Position Indicator"

    ' Tool head 3D model (procedurally built)
    Private _toolModelVisual As ModelVisual3D
    Private _showToolModel As Boolean = False
    ''' <summary>
    ''' -1 means no mesh has been built yet, so the first update always builds one.
    ''' </summary>
    Private _toolModelToolNum As Integer = -1  ' last tool number used to build the mesh
    Private _toolModelMesh As GeometryModel3D  ' cached mesh for current tool

#End Region

#Region "Overlay"

    ' --- Scale bar overlay ---
    Private _overlayCanvas As Canvas
    Private _scaleBarLine As Line
    Private _scaleBarText As TextBlock
    Private _scaleBarCapL As Line
    Private _scaleBarCapR As Line

#End Region

#Region "Public Events"

    Public Event LineClicked(gcodeLineIndex As Integer)

#End Region

#Region "Scrub Mode State"

    Private _scrubCutLines As New List(Of LinesVisual3D)
    Private _scrubRapidLines As LinesVisual3D
    Private _scrubMode As Boolean = False
    Private _scrubLineIndex As Integer = -1

#End Region

#Region "Private state"
    Private _trailSegmentIndex As Integer = -1
    Private _trailPoints As Point3DCollection
    ''' <summary>
    ''' True while OnCameraChanged is rewriting LookDirection.
    ''' </summary>
    Private _clampingZoom As Boolean = False
#End Region

#Region "Domain colors / static palette"
    ' Distinct per-tool colors (cycled if more tools than colors)
    Private Shared ReadOnly ToolPalette() As Color = {
        Color.FromRgb(230, 60, 60),      ' Red
        Color.FromRgb(60, 120, 230),     ' Blue
        Color.FromRgb(60, 200, 80),      ' Green
        Color.FromRgb(240, 160, 30),     ' Orange
        Color.FromRgb(160, 80, 210),     ' Purple
        Color.FromRgb(40, 200, 210),     ' Cyan
        Color.FromRgb(220, 210, 40),     ' Yellow
        Color.FromRgb(210, 80, 180)      ' Pink
        }
#End Region

#Region "Initialization"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ' Build the Helix viewport
        _viewport = New HelixViewport3D() With {
            .ShowViewCube = True,
            .ViewCubeOpacity = 0.5,
            .ViewCubeWidth = 80,
            .ViewCubeHeight = 80,
            .ZoomExtentsWhenLoaded = False,
            .ShowCoordinateSystem = False,
            .IsInertiaEnabled = True,
            .InfiniteSpin = False,
            .RotateAroundMouseDownPoint = True,
            .ZoomAroundMouseDownPoint = True,
            .Background = New SolidColorBrush(Color.FromRgb(43, 34, 51))
        }
        ' Close default view of the bed
        _viewport.Camera = New PerspectiveCamera With {
            .Position = New Point3D(50, -80, 60),
            .LookDirection = New Vector3D(-50, 80, -60),
            .UpDirection = New Vector3D(0, 0, 1),
            .FieldOfView = 45,
            .NearPlaneDistance = 0.01,
            .FarPlaneDistance = 100000
        }

        ' --- Lighting setup: ambient, camera-matched head light and top light ---
        ' Material colors are intentionally low so white axes, grid, and other
        ' unlit geometry remain the brightest objects.
        _lightGroup = New Model3DGroup()
        _ambientLight = New AmbientLight(Color.FromRgb(80, 80, 80))
        _headLight = New DirectionalLight(Color.FromRgb(180, 180, 180), New Vector3D(-1, -1, -1))
        _topLight = New DirectionalLight(Color.FromRgb(100, 100, 100), New Vector3D(0, 0, -1))
        _lightGroup.Children.Add(_ambientLight)
        _lightGroup.Children.Add(_headLight)
        _lightGroup.Children.Add(_topLight)
        Dim lightModel = New ModelVisual3D With {.Content = _lightGroup}
        _viewport.Children.Add(lightModel)

        ' Update headlight direction when the camera moves
        AddHandler _viewport.Camera.Changed, Sub()
                                                 UpdateHeadLight()
                                             End Sub

        ' --- Grid ---
        _gridLines = New GridLinesVisual3D() With {
            .Width = 200,
            .Length = 200,
            .MinorDistance = 10,
            .MajorDistance = 100,
            .Thickness = 1.5,
            .Fill = Nothing,
            .Normal = New Vector3D(0, 0, 1),
            .Center = New Point3D(100, 100, -1),
            .Visible = _showGrid
        }
        _viewport.Children.Add(_gridLines)

        ' --- Machine bed outline ---
        _machineBedOutline = New LinesVisual3D() With {
            .Color = Color.FromArgb(180, 100, 200, 255),
            .Thickness = 1.5
        }
        _viewport.Children.Add(_machineBedOutline)

        ' --- Axis indicators ---
        CreateAxisIndicators()

        ' --- Work envelope ---
        _workEnvelope = New BoundingBoxWireFrameVisual3D() With {
            .Color = Color.FromArgb(80, 255, 255, 255),
            .Thickness = 0.5
        }

        ' --- Rapid lines (grey) ---
        _rapidLines = New LinesVisual3D() With {
            .Color = Color.FromArgb(80, 150, 150, 150),
            .Thickness = 0.8
        }

        ' --- Toolpath object group for translate transform ---
        _toolpathTransform = New TranslateTransform3D(0, 0, 0)
        _toolpathGroup = New ModelVisual3D With {
            .Transform = _toolpathTransform
        }
        _viewport.Children.Add(_toolpathGroup)

        ' --- Mouse hover highlight + click-to-scrub ---
        AddHandler _viewport.MouseMove, AddressOf OnViewportMouseMove
        AddHandler _viewport.MouseLeave, AddressOf OnViewportMouseLeave
        AddHandler _viewport.PreviewMouseLeftButtonDown, AddressOf OnViewportMouseDown

        ' --- Scale bar overlay (Canvas on top of viewport) ---
        Dim overlayBrush = New SolidColorBrush(Color.FromArgb(180, 255, 255, 255))
        _scaleBarLine = New Line() With {.Stroke = overlayBrush, .StrokeThickness = 1.5}
        _scaleBarCapL = New Line() With {.Stroke = overlayBrush, .StrokeThickness = 1.5}
        _scaleBarCapR = New Line() With {.Stroke = overlayBrush, .StrokeThickness = 1.5}
        _scaleBarText = New TextBlock() With {
            .Foreground = New SolidColorBrush(Color.FromArgb(200, 255, 255, 255)),
            .FontSize = 11,
            .FontFamily = New FontFamily("Segoe UI")
        }
        _overlayCanvas = New Canvas() With {.IsHitTestVisible = False}
        _overlayCanvas.Children.Add(_scaleBarLine)
        _overlayCanvas.Children.Add(_scaleBarCapL)
        _overlayCanvas.Children.Add(_scaleBarCapR)
        _overlayCanvas.Children.Add(_scaleBarText)

        ' --- Wrap viewport + overlay in a Grid ---
        Dim grid As New Grid()
        grid.Children.Add(_viewport)
        grid.Children.Add(_overlayCanvas)
        Me.Content = grid

        ' Update scale bar on camera change and size change
        AddHandler _viewport.CameraChanged, AddressOf OnCameraChanged
        AddHandler _overlayCanvas.SizeChanged, Sub(s, ev) UpdateScaleBar()

        ' Initialize headlight direction
        UpdateHeadLight()
    End Sub

    ''' <summary>
    ''' Update the camera-matched head light direction from the current camera orientation.
    ''' Called by the PerspectiveCamera.Changed event and directly from SetCutView/LoadGeometry/InitializeComponent.
    ''' </summary>
    Private Sub UpdateHeadLight()
        ' The head light follows the camera's look direction, so faces turned to the viewer are
        ' always lit.
        Dim cam = TryCast(_viewport.Camera, PerspectiveCamera)
        If cam IsNot Nothing Then
            _headLight.Direction = cam.LookDirection
            If _isCutViewActive Then
                ' In cut view, use brighter lighting for contrast between tilted faces.
                _ambientLight.Color = Color.FromRgb(90, 90, 90)
                _headLight.Color = Color.FromRgb(200, 200, 200)
                _topLight.Color = Color.FromRgb(120, 120, 120)
            Else
                _ambientLight.Color = Color.FromRgb(80, 80, 80)
                _headLight.Color = Color.FromRgb(180, 180, 180)
                _topLight.Color = Color.FromRgb(100, 100, 100)
            End If
        End If
    End Sub

#End Region

#Region "Set Machine Bed, Set Work Coordinate Offset, Create Work Axis"
    ''' <summary>
    ''' Set the machine bed dimensions explicitly (before or after geometry load).
    ''' Updates the grid and bed outline with the absolute machine size.
    ''' </summary>
    Public Sub SetMachineBed(sizeX As Double, sizeY As Double)
        ' A zero or negative size is ignored, and the previous bed settings stay in effect.
        If sizeX <= 0 OrElse sizeY <= 0 Then Exit Sub

        _machineSizeX = sizeX
        _machineSizeY = sizeY
        ' Update grid to match machine size
        _gridLines.Width = sizeY
        ' With the grid normal on +Z, Length runs along X and Width across it along Y, so the
        ' sizes are swapped relative to their names.
        _gridLines.Length = sizeX
        ' The grid is put 1 unit below the bed plane so it does not fight the outline and the Z=0
        ' toolpath lines.
        _gridLines.Center = New Point3D(sizeX / 2, sizeY / 2, -1)
        ' Update bed outline
        Dim pts As New Point3DCollection()
        ' LinesVisual3D draws each consecutive pair of points as one segment. The 8 points are the
        ' 4 edges, so every corner appears twice.
        pts.Add(New Point3D(0, 0, 0))
        pts.Add(New Point3D(sizeX, 0, 0))
        pts.Add(New Point3D(sizeX, 0, 0))
        pts.Add(New Point3D(sizeX, sizeY, 0))
        pts.Add(New Point3D(sizeX, sizeY, 0))
        pts.Add(New Point3D(0, sizeY, 0))
        pts.Add(New Point3D(0, sizeY, 0))
        pts.Add(New Point3D(0, 0, 0))
        _machineBedOutline.Points = pts
        ' Scale axes proportional to machine size
        Dim axisLen = Math.Max(10.0, Math.Max(sizeX, sizeY) * 0.08)
        ' This places the axes at world (0,0,0). LoadGeometry later moves them to zTop.
        ScaleAxes(axisLen)
    End Sub

    ''' <summary>
    ''' Set the active work coordinate system offset so toolpath geometry appears in
    ''' machine space shifted by the WCO offset.
    ''' Moves all toolpath lines via a Translate3D on the ModelVisual3D parent.
    ''' </summary>
    Public Sub SetWorkOffset(wcoX As Double, wcoY As Double, wcoZ As Double)
        _wcoX = wcoX
        _wcoY = wcoY
        _wcoZ = wcoZ

        ' Move toolpath lines via their parent group transform
        _toolpathTransform.OffsetX = wcoX
        _toolpathTransform.OffsetY = wcoY
        _toolpathTransform.OffsetZ = wcoZ

    End Sub

    ''' <summary>
    ''' Create the X/Y/Z axis indicator arrows at world origin.
    ''' </summary>
    Private Sub CreateAxisIndicators()
        Dim arrowDiam = 0.8
        Dim arrowHead = 2.0

        ' X axis: red arrow from origin along +X
        _axisX = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(_axisLength, 0, 0),
            .Diameter = arrowDiam,
            .HeadLength = arrowHead,
            .Fill = New SolidColorBrush(Colors.Red)
        }
        _viewport.Children.Add(_axisX)

        _axisLabelX = New BillboardTextVisual3D() With {
            .Text = "X",
            .Foreground = Brushes.Red,
            .FontSize = 14,
            .Position = New Point3D(_axisLength + 3, 0, 0)
        }
        _viewport.Children.Add(_axisLabelX)


        ' Y axis: green arrow from origin along +Y
        _axisY = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(0, _axisLength, 0),
            .Diameter = arrowDiam,
            .HeadLength = arrowHead,
            .Fill = New SolidColorBrush(Colors.LimeGreen)
        }
        _viewport.Children.Add(_axisY)

        _axisLabelY = New BillboardTextVisual3D() With {
            .Text = "Y",
            .Foreground = Brushes.LimeGreen,
            .FontSize = 14,
            .Position = New Point3D(0, _axisLength + 3, 0)
        }
        _viewport.Children.Add(_axisLabelY)


        ' Z axis: blue arrow from origin along +Z
        _axisZ = New ArrowVisual3D() With {
            .Point1 = New Point3D(0, 0, 0),
            .Point2 = New Point3D(0, 0, _axisLength),
            .Diameter = arrowDiam,
            .HeadLength = arrowHead,
            .Fill = New SolidColorBrush(Colors.DodgerBlue)
        }
        _viewport.Children.Add(_axisZ)

        _axisLabelZ = New BillboardTextVisual3D() With {
            .Text = "Z",
            .Foreground = Brushes.DodgerBlue,
            .FontSize = 14,
            .Position = New Point3D(0, 0, _axisLength + 3)
        }
        _viewport.Children.Add(_axisLabelZ)

    End Sub
#End Region

#Region "Toolpath Load"

    ''' <summary>
    ''' Load pre-built geometry from a GCodeGeometryBuilder and populate all 3D visuals.
    ''' </summary>
    Public Sub LoadGeometry(builder As GCodeGeometryBuilder)
        ' A new file ends scrub mode, so the old file's scrub and dimmed lines leave the scene.
        ' The old stock is dropped first, so ShowAll does not cut it again only to be replaced.
        _cutViewHeightmap = Nothing
        ShowAll()
        _builder = builder
        _trailLineIndex = -1
        ' The tool model's shaft length depends on the file's depth, so its mesh is built anew.
        _toolModelMesh = Nothing

        _isLaserMode = builder.IsLaserJob
        ' More than one distinct tool number switches cut colouring to the per-tool palette.
        Dim isMultiTool = builder.ToolNumbers.Count > 1

        ' ---- Rapids (single batch) ----
        Dim rapidPts As New Point3DCollection(builder.RapidSegments.Count * 2)
        For Each seg In builder.RapidSegments
            rapidPts.Add(seg.P1)
            rapidPts.Add(seg.P2)
        Next
        _rapidLines.Points = rapidPts
        ' A reload keeps the current ShowRapids setting.
        If _showRapids Then
            If Not _toolpathGroup.Children.Contains(_rapidLines) Then
                _toolpathGroup.Children.Add(_rapidLines)
            End If
        Else
            If _toolpathGroup.Children.Contains(_rapidLines) Then
                _toolpathGroup.Children.Remove(_rapidLines)
            End If
        End If

        ' ---- Clear old cut lines ----
        For Each lv In _cutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _cutLines.Clear()
        _toolCutLines.Clear()
        _toolVisibility.Clear()
        _toolColors.Clear()

        ' ---- Group cut segments by tool number, then by color within tool ----
        _cutSegmentPoints = New Point3DCollection(builder.CutSegments.Count * 2)

        ' First pass: bucket cut segment points by toolNumber → color → collection
        Dim toolGroups As New Dictionary(Of Integer, Dictionary(Of Color, Point3DCollection))

        For Each seg In builder.CutSegments
            _cutSegmentPoints.Add(seg.P1)
            _cutSegmentPoints.Add(seg.P2)

            ' Colour priority: laser S value, then tool palette when there is more than one tool,
            ' then Z depth. ShowUpToLine repeats this rule; both must match or scrubbed colours
            ' will differ from the full view.
            Dim segColor As Color
            If _isLaserMode Then
                segColor = builder.GetSColor(seg.SValue)
            ElseIf isMultiTool Then
                Dim toolIdx = builder.ToolNumbers.IndexOf(seg.ToolNumber)
                ' The palette repeats every 8 tools. For example, the 9th tool in ToolNumbers
                ' (index 8) gets index 0 again, which is red.
                Dim colorIdx = toolIdx Mod ToolPalette.Length
                segColor = ToolPalette(colorIdx)
            Else
                segColor = builder.GetDepthColor(seg.ZDepth)
            End If

            Dim toolNum = seg.ToolNumber
            ' Segments are batched into one LinesVisual3D per tool and colour, not one per
            ' segment. This keeps the visual count low and lets SetToolVisible add or remove a
            ' whole tool's lines at once.
            If Not toolGroups.ContainsKey(toolNum) Then
                toolGroups(toolNum) = New Dictionary(Of Color, Point3DCollection)()
            End If

            Dim colorMap = toolGroups(toolNum)
            If Not colorMap.ContainsKey(segColor) Then
                colorMap(segColor) = New Point3DCollection()
            End If
            colorMap(segColor).Add(seg.P1)
            colorMap(segColor).Add(seg.P2)
        Next

        ' Second pass: create LinesVisual3D per tool+color group
        For Each toolEntry In toolGroups
            Dim toolNum = toolEntry.Key
            Dim toolLines As New List(Of LinesVisual3D)()

            For Each colorEntry In toolEntry.Value
                Dim lv As New LinesVisual3D With {
                    .Color = colorEntry.Key,
                    .Thickness = 1.5,
                    .Points = colorEntry.Value
                }
                toolLines.Add(lv)
                _cutLines.Add(lv)
                _toolpathGroup.Children.Add(lv)
            Next

            _toolCutLines(toolNum) = toolLines
            _toolVisibility(toolNum) = True
            ' Store representative color per tool
            If isMultiTool Then
                Dim toolIdx = builder.ToolNumbers.IndexOf(toolNum)
                Dim colorIdx = toolIdx Mod ToolPalette.Length
                _toolColors(toolNum) = ToolPalette(colorIdx)
            ElseIf _isLaserMode Then
                _toolColors(toolNum) = Color.FromRgb(220, 80, 40)  ' laser orange
            Else
                ' A single-tool, non-laser job uses the colour at mid depth. For example, MinZ -6
                ' and MaxZ 0 use the depth colour for -3.
                _toolColors(toolNum) = builder.GetDepthColor((builder.MinZ + builder.MaxZ) / 2.0)
            End If
        Next

        ' ---- Work envelope ----
        Dim bMin = builder.BoundsMin
        Dim bMax = builder.BoundsMax
        _workEnvelope.BoundingBox = New Rect3D(bMin.X, bMin.Y, bMin.Z, bMax.X - bMin.X, bMax.Y - bMin.Y, bMax.Z - bMin.Z)
        If Not _toolpathGroup.Children.Contains(_workEnvelope) Then _toolpathGroup.Children.Add(_workEnvelope)

        ' ---- Position grid and axes at the bottom of the toolpath bounding box (shifted by WCO Z) ----
        Dim zTop = bMin.Z + _wcoZ
        Dim originPoint As New Point3D(0, 0, zTop)

        ' Without a bed size, the grid is 1.5 times the larger XY span of the toolpath. For
        ' example, a 200 x 120 job gives a 300 x 300 grid and axes max(10, 30) = 30 long.
        If _machineSizeX <= 0 OrElse _machineSizeY <= 0 Then
            ' No explicit machine bed — size grid to the load geometry
            Dim loadSize = Math.Max(bMax.X - bMin.X, bMax.Y - bMin.Y)
            ' An empty or single-point job has loadSize 0. The grid and axes then keep their
            ' previous size and place.
            If loadSize > 0 Then
                _gridLines.Width = loadSize * 1.5
                _gridLines.Length = loadSize * 1.5
                ' The grid is outside _toolpathGroup, so the WCO X/Y shift is added here. It sits
                ' 1 unit below zTop so it does not overlap lines lying exactly on that plane.
                _gridLines.Center = New Point3D((bMin.X + bMax.X) / 2 + _wcoX, (bMin.Y + bMax.Y) / 2 + _wcoY, zTop - 1)
                ' Scale axes proportional to load geometry
                Dim axisLen = Math.Max(10.0, loadSize * 0.15)
                originPoint = New Point3D(bMin.X + _wcoX, bMin.Y + _wcoY, zTop)
                PositionAxes(axisLen, originPoint)
            End If
        Else
            ' Explicit machine bed set — center grid on the machine bed and move the bed outline to zTop
            _gridLines.Center = New Point3D(_machineSizeX / 2, _machineSizeY / 2, zTop - 1)
            Dim verts As New Point3DCollection()
            verts.Add(New Point3D(0, 0, zTop))
            verts.Add(New Point3D(_machineSizeX, 0, zTop))
            verts.Add(New Point3D(_machineSizeX, 0, zTop))
            verts.Add(New Point3D(_machineSizeX, _machineSizeY, zTop))
            verts.Add(New Point3D(_machineSizeX, _machineSizeY, zTop))
            verts.Add(New Point3D(0, _machineSizeY, zTop))
            verts.Add(New Point3D(0, _machineSizeY, zTop))
            verts.Add(New Point3D(0, 0, zTop))
            _machineBedOutline.Points = verts
            ' Scale axes proportional to machine bed XY dimensions
            Dim axisLen = Math.Max(10.0, Math.Max(_machineSizeX, _machineSizeY) * 0.08)
            PositionAxes(axisLen, New Point3D(0, 0, zTop))
        End If

        ' Trail indices from the previous file would point into the wrong segment list, so they
        ' are reset whenever new geometry loads.
        ClearTracking()

        ' ---- Build cut view mesh if enabled ----
        If _cutViewEnabled Then
            _cutViewHeightmap = New CutViewHeightmap(builder.BoundsMin, builder.BoundsMax,
                                                      _cutViewMargin, _cutViewEndmillDiam, _cutViewColor,
                                                      _cutViewToolType, _cutViewVBitAngle, _cutViewToolProfiles)
            RebuildCutViewMesh()
            ' In cut view mode, all toolpath line visuals are hidden — the 3D stock model
            ' is the visual representation of what has been cut.
            HideAllLineVisuals()
            _isCutViewActive = True
            UpdateHeadLight()
        End If

        ' Zoom runs last so the extents include every visual added above.
        ZoomExtents()
    End Sub

#End Region

#Region "Position Axes"
    ''' <summary>Rescale axis indicator arrows and label positions to match the given length.</summary>
    Private Sub ScaleAxes(length As Double)
        PositionAxes(length, New Point3D(0, 0, 0))
    End Sub

    ''' <summary>
    ''' Reposition axis indicator arrows and labels to a given origin with the given length.
    ''' Diameter and head length are scaled relative to axis length so arrowheads stay proportional.
    ''' </summary>
    Private Sub PositionAxes(length As Double, origin As Point3D)
        _axisLength = length
        ' Arrow thickness and head grow with length but have minimums. Length 24 gives diameter
        ' 0.96 and head 2.4; length 10 gives 0.4 and 1.0. Labels sit 15% beyond each arrow tip.
        Dim diam = Math.Max(0.3, length * 0.04)
        Dim head = Math.Max(1.0, length * 0.1)
        Dim ox = origin.X, oy = origin.Y, oz = origin.Z

        _axisX.Point1 = origin
        _axisX.Point2 = New Point3D(ox + length, oy, oz)
        _axisX.Diameter = diam
        _axisX.HeadLength = head

        _axisY.Point1 = origin
        _axisY.Point2 = New Point3D(ox, oy + length, oz)
        _axisY.Diameter = diam
        _axisY.HeadLength = head

        _axisZ.Point1 = origin
        _axisZ.Point2 = New Point3D(ox, oy, oz + length)
        _axisZ.Diameter = diam
        _axisZ.HeadLength = head

        _axisLabelX.Position = New Point3D(ox + length + length * 0.15, oy, oz)
        _axisLabelY.Position = New Point3D(ox, oy + length + length * 0.15, oz)
        _axisLabelZ.Position = New Point3D(ox, oy, oz + length + length * 0.15)
    End Sub

#End Region

#Region "Set View Angle Preset (Top, Side, Front, Isometric), Zoom to Extents"

    ''' <summary>
    ''' Set the camera to a preset view angle (Top, Front, Right, Isometric).
    ''' Uses machine bed size when available, falls back to geometry bounds.
    ''' </summary>
    Public Sub SetView(preset As ViewPreset)
        Dim cx, cy, cz, extent As Double

        ' The bed size wins over the geometry bounds. With a bed, the view centres on Z = 0, not
        ' on the toolpath depth.
        If _machineSizeX > 0 AndAlso _machineSizeY > 0 Then
            cx = _machineSizeX / 2
            cy = _machineSizeY / 2
            cz = 0
            extent = Math.Max(_machineSizeX, _machineSizeY)
        ElseIf _builder IsNot Nothing Then
            cx = (_builder.BoundsMin.X + _builder.BoundsMax.X) / 2
            cy = (_builder.BoundsMin.Y + _builder.BoundsMax.Y) / 2
            cz = (_builder.BoundsMin.Z + _builder.BoundsMax.Z) / 2
            Dim dx = _builder.BoundsMax.X - _builder.BoundsMin.X
            Dim dy = _builder.BoundsMax.Y - _builder.BoundsMin.Y
            Dim dz = _builder.BoundsMax.Z - _builder.BoundsMin.Z
            extent = Math.Max(dx, Math.Max(dy, dz))
        Else
            Return
        End If

        ' The camera stands back 1.8 times the largest extent; a 300 mm bed gives 540.
        Dim dist = extent * 1.8
        Dim cam = DirectCast(_viewport.Camera, PerspectiveCamera)

        Select Case preset
            Case ViewPreset.Top
                cam.Position = New Point3D(cx, cy, cz + dist)
                cam.LookDirection = New Vector3D(0, 0, -1)
                ' Looking straight down, a Z up direction would be parallel to the look direction.
                ' Y is used as up instead.
                cam.UpDirection = New Vector3D(0, 1, 0)
            Case ViewPreset.Front
                cam.Position = New Point3D(cx, cy - dist, cz)
                cam.LookDirection = New Vector3D(0, 1, 0)
                cam.UpDirection = New Vector3D(0, 0, 1)
            Case ViewPreset.Right
                cam.Position = New Point3D(cx + dist, cy, cz)
                cam.LookDirection = New Vector3D(-1, 0, 0)
                cam.UpDirection = New Vector3D(0, 0, 1)
            Case ViewPreset.Isometric
                cam.Position = New Point3D(cx + dist * 0.7, cy - dist * 0.7, cz + dist * 0.7)
                ' Computed as centre minus position, so this LookDirection's length equals the
                ' distance to the centre.
                cam.LookDirection = New Point3D(cx, cy, cz) - cam.Position
                cam.UpDirection = New Vector3D(0, 0, 1)
        End Select
    End Sub

    ''' <summary>Zoom the camera to fit the entire loaded geometry.</summary>
    Public Sub ZoomExtents()
        ' Animates the fit over 500 ms.
        _viewport.ZoomExtents(500)
    End Sub

#End Region

#Region "Set trailing format - Show to Line, Show All"

    ''' <summary>Total number of lines in the loaded toolpath.</summary>
    Public ReadOnly Property TotalLines As Integer
        Get
            Return If(_builder Is Nothing, 0, _builder.LineCount)
        End Get
    End Property

    ''' <summary>Show all geometry up to the given G-Code line index (scrub / multi-select preview).</summary>
    Public Sub ShowUpToLine(lineIndex As Integer)
        If _builder Is Nothing Then Exit Sub

        ' Skip if the scrub target hasn't changed
        If lineIndex = _scrubLineIndex AndAlso _scrubMode Then Exit Sub
        _scrubLineIndex = lineIndex

        ' In cut view mode, scrub re-renders the heightmap mesh (no line visuals to scrub)
        If _cutViewEnabled Then
            ' Setting scrub mode first makes RebuildCutViewMesh cut only up to _scrubLineIndex.
            _scrubMode = True
            RebuildCutViewMesh()
            UpdateToolModel(lineIndex)
            Exit Sub
        End If

        Dim isMultiTool = _builder.ToolNumbers.Count > 1

        ' On the first scrub, hide original cut lines and rapid lines
        If Not _scrubMode Then
            ' The original cut and rapid visuals are only removed from the scene. They stay in
            ' _cutLines and _rapidLines for ShowAll to restore.
            _scrubMode = True
            For Each lv In _cutLines
                If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
            Next
            If _toolpathGroup.Children.Contains(_rapidLines) Then _toolpathGroup.Children.Remove(_rapidLines)
        End If

        ' Clear previously built scrub geometry
        For Each lv In _scrubCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _scrubCutLines.Clear()

        If _scrubRapidLines IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_scrubRapidLines) Then _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        _scrubRapidLines = Nothing

        ' Clear previously built dimmed geometry
        For Each lv In _dimmedCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _dimmedCutLines.Clear()
        If _dimmedRapidLines IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_dimmedRapidLines) Then _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
        _dimmedRapidLines = Nothing

        ' Sort cut segments into executed (bright) and unexecuted (dim) buckets
        Dim execColorGroups As New Dictionary(Of Color, Point3DCollection)()
        Dim dimColorGroups As New Dictionary(Of Color, Point3DCollection)()

        For segIdx = 0 To _builder.CutSegments.Count - 1
            Dim seg = _builder.CutSegments(segIdx)

            ' Skip segments from hidden tools
            If _toolVisibility.ContainsKey(seg.ToolNumber) AndAlso Not _toolVisibility(seg.ToolNumber) Then
                Continue For
            End If

            ' Determine segment color
            Dim segColor As Color
            If _isLaserMode Then
                segColor = _builder.GetSColor(seg.SValue)
            ElseIf isMultiTool Then
                Dim toolIdx = _builder.ToolNumbers.IndexOf(seg.ToolNumber)
                Dim colorIdx = toolIdx Mod ToolPalette.Length
                segColor = ToolPalette(colorIdx)
            Else
                segColor = _builder.GetDepthColor(seg.ZDepth)
            End If

            ' Use line map to check execution status
            Dim segLine = _builder.CutSegmentLineMap(segIdx)
            If segLine <= lineIndex Then
                ' Executed — bright color in the execution buckets
                If Not execColorGroups.ContainsKey(segColor) Then
                    execColorGroups(segColor) = New Point3DCollection()
                End If
                execColorGroups(segColor).Add(seg.P1)
                execColorGroups(segColor).Add(seg.P2)
            Else
                ' Unexecuted — alpha-reduced dim color
                Dim dimColor = Color.FromArgb(25, segColor.R, segColor.G, segColor.B)
                If Not dimColorGroups.ContainsKey(dimColor) Then
                    dimColorGroups(dimColor) = New Point3DCollection()
                End If
                dimColorGroups(dimColor).Add(seg.P1)
                dimColorGroups(dimColor).Add(seg.P2)
            End If
        Next

        ' Create bright visuals grouped by color
        For Each colorEntry In execColorGroups
            Dim lv As New LinesVisual3D With {
                .Color = colorEntry.Key,
                .Thickness = 1.5,
                .Points = colorEntry.Value
            }
            _scrubCutLines.Add(lv)
            _toolpathGroup.Children.Add(lv)
        Next

        ' Create dimmed visuals grouped by the alpha-reduced color
        For Each colorEntry In dimColorGroups
            Dim lv As New LinesVisual3D With {
                .Color = colorEntry.Key,
                .Thickness = 1,
                .Points = colorEntry.Value
            }
            _dimmedCutLines.Add(lv)
            _toolpathGroup.Children.Add(lv)
        Next

        ' Rapids: build with dimming
        If _showRapids Then
            Dim execRapids As New Point3DCollection()
            Dim dimRapids As New Point3DCollection()

            For segIdx = 0 To _builder.RapidSegments.Count - 1
                Dim seg = _builder.RapidSegments(segIdx)
                If _builder.RapidSegmentLineMap(segIdx) <= lineIndex Then
                    execRapids.Add(seg.P1)
                    execRapids.Add(seg.P2)
                Else
                    dimRapids.Add(seg.P1)
                    dimRapids.Add(seg.P2)
                End If
            Next

            ' A rapid visual is created only when its bucket has points. Otherwise the field stays
            ' Nothing, which the clearing code checks.
            If execRapids.Count > 0 Then
                _scrubRapidLines = New LinesVisual3D() With {
                    .Color = Color.FromArgb(80, 150, 150, 150),
                    .Thickness = 0.8,
                    .Points = execRapids
                }
                _toolpathGroup.Children.Add(_scrubRapidLines)
            End If
            If dimRapids.Count > 0 Then
                _dimmedRapidLines = New LinesVisual3D() With {
                    .Color = Color.FromArgb(15, 150, 150, 150),
                    .Thickness = 0.5,
                    .Points = dimRapids
                }
                _toolpathGroup.Children.Add(_dimmedRapidLines)
            End If
        End If

        ' Update 3D tool model to the tool that is active at this line
        UpdateToolModel(lineIndex)

    End Sub

    ''' <summary>Exit scrub mode and restore original cut lines and rapids.</summary>
    Public Sub ShowAll()
        ' Outside scrub mode there is nothing to restore.
        If Not _scrubMode Then Exit Sub
        _scrubMode = False
        _scrubLineIndex = -1

        ' In cut view mode, restore the full heightmap
        If _cutViewEnabled Then
            If _cutViewHeightmap IsNot Nothing Then
                ' Scrubbing left the heightmap partly cut. Invalidating makes the rebuild reapply
                ' every segment.
                _cutViewHeightmap.InvalidateCache()
            End If
            RebuildCutViewMesh()
            Exit Sub
        End If

        ' Remove scrub geometry
        For Each lv In _scrubCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _scrubCutLines.Clear()

        If _scrubRapidLines IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_scrubRapidLines) Then _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        _scrubRapidLines = Nothing

        ' Remove dimmed geometry
        For Each lv In _dimmedCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        _dimmedCutLines.Clear()

        If _dimmedRapidLines IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_dimmedRapidLines) Then _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
        _dimmedRapidLines = Nothing

        ' Restore original cut line visibility (respecting per-tool visibility)
        For Each entry In _toolCutLines
            ' Tools missing from the visibility map are shown.
            Dim visible = Not _toolVisibility.ContainsKey(entry.Key) OrElse _toolVisibility(entry.Key)
            For Each lv In entry.Value
                If visible Then
                    If Not _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Add(lv)
                Else
                    If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
                End If
            Next
        Next

        ' Restore rapid lines
        If _showRapids AndAlso _rapidLines IsNot Nothing Then
            If Not _toolpathGroup.Children.Contains(_rapidLines) Then _toolpathGroup.Children.Add(_rapidLines)
        End If

        ' Hide the 3D tool model
        RemoveToolModel()
    End Sub

#End Region

#Region "Update trailing format"
    ''' <summary>
    ''' Progressively reveal cut lines as NC file execution progresses.
    ''' Accumulates executed cut segment points into the _trailPoints buffer,
    ''' shown as a green trail.
    ''' </summary>
    Public Sub UpdateTrail(currentGCodeLine As Integer)
        ' The trail only moves forward. A line at or before the last one seen is ignored. To go
        ' back, call ClearTracking first; it resets _trailLineIndex to -1.
        If _builder Is Nothing OrElse currentGCodeLine <= _trailLineIndex Then Exit Sub
        _trailLineIndex = currentGCodeLine

        ' ---- Cut view mode: mesh heightmap ----
        If _cutViewEnabled Then
            If _cutViewHeightmap IsNot Nothing Then
                ' The heightmap is cut by every segment up to the current line. Unlike line mode,
                ' the stock mesh is rebuilt and replaced on each advance.
                _cutViewHeightmap.ApplySegments(_builder.CutSegments, _builder.CutSegmentLineMap, currentGCodeLine)
                Dim vertMesh As MeshGeometry3D = Nothing
                Dim toolMesh As MeshGeometry3D = Nothing
                _cutViewHeightmap.BuildMeshes(vertMesh, toolMesh)
                Dim stockModel = _cutViewHeightmap.CreateModel(vertMesh, toolMesh)
                ' Replace previous cut view visual
                If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
                    _toolpathGroup.Children.Remove(_cutViewModel)
                End If
                _cutViewModel = New ModelVisual3D With {.Content = stockModel}
                _toolpathGroup.Children.Add(_cutViewModel)
            End If
            UpdateToolModel(currentGCodeLine)
            Exit Sub
        End If

        ' ---- Line mode: execute trail ----
        If _trailPoints Is Nothing Then _trailPoints = New Point3DCollection()

        ' Scan forward from where we left off — add executed segments to the trail buffer
        Dim startIdx = _trailSegmentIndex + 1
        Dim added = False

        For segIdx = startIdx To _builder.CutSegments.Count - 1
            Dim segLine = _builder.CutSegmentLineMap(segIdx)
            If segLine > currentGCodeLine Then Exit For

            Dim seg = _builder.CutSegments(segIdx)
            _trailPoints.Add(seg.P1)
            _trailPoints.Add(seg.P2)
            _trailSegmentIndex = segIdx
            added = True
        Next

        ' Create completed trail lines once, then update points in place (single visual)
        If added Then
            ' The visual is created once with _trailPoints as its Points. Later calls only add to
            ' that same collection and never assign Points again.
            If _completedTrailLines Is Nothing Then
                _completedTrailLines = New LinesVisual3D() With {
                    .Color = Color.FromRgb(0, 220, 0),
                    .Thickness = 2.5,
                    .Points = _trailPoints
                }
                _toolpathGroup.Children.Add(_completedTrailLines)
            End If
        End If

        UpdateToolModel(currentGCodeLine)
    End Sub

#End Region

#Region "Clear execution trail - stop/reset track"

    ''' <summary>
    ''' Clear the completed trail geometry and reset trail tracking state.
    ''' </summary>
    Public Sub ClearTracking()
        ' Remove the trail visual from the toolpath group
        If _completedTrailLines IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_completedTrailLines) Then _toolpathGroup.Children.Remove(_completedTrailLines)
        End If
        _completedTrailLines = Nothing
        _trailPoints = Nothing
        _trailSegmentIndex = -1
        ' Back to -1 so UpdateTrail accepts any line from 0 on.
        _trailLineIndex = -1

        ' Reset heightmap tracking so re-scrub after stop includes all segments
        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.InvalidateCache()
        End If

    End Sub

#End Region

#Region "Update 3D Tool Model Visual"

    ''' <summary>Show or hide the 3D tool position indicator.</summary>
    Public Property ShowToolModel As Boolean
        Get
            Return _showToolModel
        End Get
        Set(value As Boolean)
            _showToolModel = value
            ' Hiding removes the model at once. Showing again waits for the next UpdateToolModel
            ' call.
            If Not value Then RemoveToolModel()
        End Set
    End Property

    ''' <summary>Position the tool head 3D model at the machine position for the given G-Code line.</summary>
    Public Sub UpdateToolModel(lineIndex As Integer)
        ' Nothing is drawn until a builder is loaded and the indicator is switched on.
        If Not _showToolModel OrElse _builder Is Nothing Then Exit Sub

        Dim pos = _builder.GetPositionAtLine(lineIndex)
        Dim toolNum = _builder.GetToolAtLine(lineIndex)

        ' Resolve tool profile for the active tool
        Dim useDiam = _cutViewEndmillDiam
        Dim useType = _cutViewToolType
        Dim useAngle = _cutViewVBitAngle
        If _cutViewToolProfiles IsNot Nothing AndAlso _cutViewToolProfiles.ContainsKey(toolNum) Then
            Dim p = _cutViewToolProfiles(toolNum)
            useDiam = p.Diameter
            useType = p.ToolType
            useAngle = p.VBitAngle
        End If
        ' A zero or negative diameter falls back to 3.0 for display.
        If useDiam <= 0 Then useDiam = 3.0

        ' Max depth below the work surface
        Dim depthOffset = Math.Abs(_builder.MinZ)

        ' Shaft length scales with depth so the tool protrudes above the stock
        Dim shaftLen = Math.Max(10.0, depthOffset * 1.1)

        ' Radius for the mesh builder
        Dim rad = useDiam / 2.0

        ' Build or reuse cached mesh (shape changes with tool change)
        If toolNum <> _toolModelToolNum OrElse _toolModelMesh Is Nothing Then
            _toolModelToolNum = toolNum
            _toolModelMesh = BuildToolMesh(rad, shaftLen, useType, useAngle)
        End If

        ' Remove previous model visual and rebuild at new position
        RemoveToolModel()

        Dim xform As New Transform3DGroup()
        ' Every mesh has its tip at z = 0, so this translation puts the tip on the programmed
        ' position. The visual is in _toolpathGroup and so also gets the work offset.
        xform.Children.Add(New TranslateTransform3D(pos.X, pos.Y, pos.Z))

        _toolModelVisual = New ModelVisual3D With {
            .Content = _toolModelMesh,
            .Transform = xform
        }
        _toolpathGroup.Children.Add(_toolModelVisual)
    End Sub

    ''' <summary>Build a GeometryModel3D mesh for a spindle tool with the given shape.</summary>
    Private Function BuildToolMesh(radius As Double, shaftLength As Double, toolType As CutToolType, vBitAngle As Double) As GeometryModel3D
        Dim b = New MeshBuilder(False, False, False)
        Dim seg = 24

        Select Case toolType
            Case CutToolType.Ballnose
                ' Sphere at z=0..2*radius, cylinder shaft above its center
                b.AddSphere(New Point3D(0, 0, radius), radius, seg, seg)
                b.AddCylinder(New Point3D(0, 0, radius), New Point3D(0, 0, radius + shaftLength), radius, seg)
            Case CutToolType.VBit
                Dim halfAngleRad = vBitAngle / 2.0 * Math.PI / 180.0
                ' The cone height comes from the half angle. A 90° bit with radius 3 gives 3 / tan
                ' 45° = 3; a 60° bit gives 3 / tan 30° ≈ 5.2. Very wide angles are held to at
                ' least 0.5.
                Dim height = radius / Math.Tan(halfAngleRad)
                If height < 0.5 Then height = 0.5
                ' Cone: base at z=height, apex at z=0
                b.AddCone(New Point3D(0, 0, height), New Point3D(0, 0, 0), radius, True, seg)
                b.AddCylinder(New Point3D(0, 0, height), New Point3D(0, 0, height + shaftLength), radius, seg)
            Case Else ' Flat
                b.AddCylinder(New Point3D(0, 0, 0), New Point3D(0, 0, shaftLength), radius, seg, True, True)
        End Select

        Dim mesh = b.ToMesh(False)

        Dim brush = New SolidColorBrush(Color.FromRgb(180, 185, 190))
        Dim mat = New MaterialGroup()
        mat.Children.Add(New DiffuseMaterial(brush))
        mat.Children.Add(New SpecularMaterial(Brushes.White, 60))

        ' The back material keeps the mesh visible when the camera sees its inner faces.
        Return New GeometryModel3D(mesh, mat) With {.BackMaterial = New DiffuseMaterial(brush)}
    End Function

    ''' <summary>Remove the tool model visual if present.</summary>
    Private Sub RemoveToolModel()
        If _toolModelVisual IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_toolModelVisual) Then
            _toolpathGroup.Children.Remove(_toolModelVisual)
        End If
        _toolModelVisual = Nothing
    End Sub

#End Region

#Region "Set Visibility State for Toolpath trace - Rapids, tools, lasers"

    ''' <summary>Add or remove a child visual from a parent container.</summary>
    Private Sub SetChildVisible(child As Visual3D, parent As ModelVisual3D, visible As Boolean)
        If visible Then
            If Not parent.Children.Contains(child) Then parent.Children.Add(child)
        Else
            If parent.Children.Contains(child) Then parent.Children.Remove(child)
        End If
    End Sub

    ' Show/hide rapids
    Public Property ShowRapids As Boolean
        Get
            Return _showRapids
        End Get
        Set(value As Boolean)
            _showRapids = value
            ' While scrubbing or in cut view the full rapids stay out of the scene; scrub rapids are
            ' rebuilt instead.
            If _rapidLines IsNot Nothing Then SetChildVisible(_rapidLines, _toolpathGroup, value AndAlso Not _scrubMode AndAlso Not _cutViewEnabled)
            If _scrubMode AndAlso Not _cutViewEnabled Then
                _scrubMode = False
                ShowUpToLine(_scrubLineIndex)
            End If
        End Set
    End Property

    ' --- Per-tool visibility ---

    Public Sub SetToolVisible(toolNumber As Integer, visible As Boolean)
        If _toolCutLines.ContainsKey(toolNumber) Then
            _toolVisibility(toolNumber) = visible
            ' While scrubbing or in cut view the tool's full lines stay out of the scene; scrub
            ' lines are rebuilt instead.
            For Each lv In _toolCutLines(toolNumber)
                If visible AndAlso Not _scrubMode AndAlso Not _cutViewEnabled Then
                    If Not _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Add(lv)
                Else
                    If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
                End If
            Next
            If _scrubMode AndAlso Not _cutViewEnabled Then
                _scrubMode = False
                ShowUpToLine(_scrubLineIndex)
            End If
        End If
    End Sub

    ' --- Exposed state for color panel sync ---

    Public ReadOnly Property IsLaserMode As Boolean
        Get
            Return _isLaserMode
        End Get
    End Property

    Public ReadOnly Property ToolNumbers As List(Of Integer)
        Get
            Return If(_builder Is Nothing, New List(Of Integer)(), _builder.ToolNumbers)
        End Get
    End Property

    ''' <summary>Get the tool number active at the given G-Code line index (for scrub tool panel synchronization).</summary>
    Public Function GetToolAtLine(lineIndex As Integer) As Integer
        Return If(_builder Is Nothing, 0, _builder.GetToolAtLine(lineIndex))
    End Function

    ''' <summary>
    ''' This is the live dictionary; LoadGeometry clears and refills it.
    ''' </summary>
    Public ReadOnly Property ToolColors As Dictionary(Of Integer, Color)
        Get
            Return _toolColors
        End Get
    End Property

#End Region

#Region "Set Visibility State for grid and machine bed"

    ''' <summary>Show or hide the grid lines.</summary>
    Public Property ShowGrid As Boolean
        Get
            Return _showGrid
        End Get
        Set(value As Boolean)
            _showGrid = value
            If _gridLines IsNot Nothing Then _gridLines.Visible = value
        End Set
    End Property

#End Region

#Region "Hover Highlight FindClosestSegment"

    ''' <summary>Throttled mouse-move hit test for segment highlight.</summary>
    Private Sub OnViewportMouseMove(sender As Object, e As MouseEventArgs)
        ' Hover highlighting and Ctrl+click are off in cut view, where no lines are shown.
        If _cutViewEnabled Then Exit Sub
        Dim now = DateTime.UtcNow
        ' Each hit test projects every cut segment. The 50 ms gap limits this to about 20 scans
        ' per second.
        If (now - _lastHitTestTime).TotalMilliseconds < 50 Then Exit Sub
        _lastHitTestTime = now

        If _builder Is Nothing OrElse _builder.CutSegments.Count = 0 Then Exit Sub

        Dim mousePos = e.GetPosition(_viewport)
        Dim closestIdx = FindClosestSegment(mousePos)

        ' The highlight is redrawn only when the nearest segment changes.
        If closestIdx >= 0 AndAlso closestIdx <> _hoveredSegmentIndex Then
            _hoveredSegmentIndex = closestIdx
            Dim seg = _builder.CutSegments(closestIdx)
            ShowHighlight(seg.P1, seg.P2)
        ElseIf closestIdx < 0 AndAlso _hoveredSegmentIndex >= 0 Then
            _hoveredSegmentIndex = -1
            ClearHighlight()
        End If
    End Sub

    Private Sub OnViewportMouseLeave(sender As Object, e As MouseEventArgs)
        _hoveredSegmentIndex = -1
        ClearHighlight()
    End Sub

    ''' <summary>Ctrl+Click on a cut segment → raise LineClicked for that line.</summary>
    Private Sub OnViewportMouseDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) AndAlso _hoveredSegmentIndex >= 0 AndAlso _builder IsNot Nothing Then
            ' _hoveredSegmentIndex indexes CutSegments, so it is mapped to its G-code line before
            ' the event is raised.
            Dim gcodeLine = _builder.CutSegmentLineMap(_hoveredSegmentIndex)
            RaiseEvent LineClicked(gcodeLine)
            ' Marks the press handled only for Ctrl+click on a hovered segment. Other clicks pass
            ' on unchanged.
            e.Handled = True
        End If
    End Sub

    ''' <summary>Screen-space hit test: project cut segment midpoints to 2D and find closest within threshold.</summary>
    Private Function FindClosestSegment(mousePos As System.Windows.Point) As Integer
        Dim vp As Viewport3D = _viewport.Viewport
        ' The hit test needs the inner Viewport3D; without it, nothing counts as hovered.
        If vp Is Nothing Then Return -1

        Dim closestDist As Double = Double.MaxValue
        Dim closestIdx As Integer = -1

        For i = 0 To _builder.CutSegments.Count - 1
            Dim seg = _builder.CutSegments(i)
            If _toolVisibility.ContainsKey(seg.ToolNumber) AndAlso Not _toolVisibility(seg.ToolNumber) Then Continue For

            ' Midpoints are shifted by the work offset here because the projection works in world
            ' space. The drawn lines get that shift from _toolpathTransform instead.
            Dim mid = New Point3D(
                (seg.P1.X + seg.P2.X) / 2 + _wcoX,
                (seg.P1.Y + seg.P2.Y) / 2 + _wcoY,
                (seg.P1.Z + seg.P2.Z) / 2 + _wcoZ)
            Dim screen = Viewport3DHelper.Point3DtoPoint2D(vp, mid)

            Dim dx = screen.X - mousePos.X
            Dim dy = screen.Y - mousePos.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)

            If dist < closestDist Then
                closestDist = dist
                closestIdx = i
            End If
        Next

        ' Only a midpoint within 8 px of the cursor counts as a hit.
        Return If(closestDist <= 8.0, closestIdx, -1)
    End Function

    Private Sub ShowHighlight(p1 As Point3D, p2 As Point3D)
        If _highlightLine Is Nothing Then
            ' One highlight visual is created on first use and reused after that.
            _highlightLine = New LinesVisual3D() With {
                .Color = Color.FromRgb(255, 255, 100),
                .Thickness = 4
            }
        End If
        ' The highlight is a child of _toolpathGroup, so it takes the raw segment points and gets
        ' the work offset from the group transform. Adding the offset here would apply it twice.
        Dim pts = New Point3DCollection(2)
        pts.Add(p1)
        pts.Add(p2)
        _highlightLine.Points = pts
        If Not _toolpathGroup.Children.Contains(_highlightLine) Then
            _toolpathGroup.Children.Add(_highlightLine)
        End If
    End Sub

    Private Sub ClearHighlight()
        If _highlightLine IsNot Nothing Then
            If _toolpathGroup.Children.Contains(_highlightLine) Then
                _toolpathGroup.Children.Remove(_highlightLine)
            End If
        End If
    End Sub

#End Region

#Region "Cut View on/off"

    ''' <summary>
    ''' Enable or disable the 3D heightmap cut view. When enabled, swaps cut lines for a
    ''' stock-colored model that shows the material removed as the simulation progresses.
    ''' </summary>
    Public Sub SetCutView(enabled As Boolean, endmillDiam As Double,
                          margin As Double, stockColor As Color,
                          Optional toolType As CutToolType = CutToolType.Flat,
                          Optional vBitAngle As Double = 90.0)
        _cutViewEndmillDiam = endmillDiam
        _cutViewMargin = margin
        _cutViewColor = stockColor
        _cutViewEnabled = enabled
        _cutViewToolType = toolType
        _cutViewVBitAngle = vBitAngle
        ' The tool model is built from these settings, so its mesh is built anew.
        _toolModelMesh = Nothing

        ' Enabling before any geometry loads only stores the settings; LoadGeometry builds the
        ' heightmap later.
        If enabled AndAlso _builder IsNot Nothing Then
            _cutViewHeightmap = New CutViewHeightmap(_builder.BoundsMin, _builder.BoundsMax,
                                                      margin, endmillDiam, stockColor, toolType, vBitAngle,
                                                      _cutViewToolProfiles)
            RebuildCutViewMesh()
            HideAllLineVisuals()
            '  Track state for UpdateHeadLight to apply stronger lighting in cut view mode
            _isCutViewActive = True
            UpdateHeadLight()
        Else
            _isCutViewActive = False
            UpdateHeadLight()
            ' Remove stock model
            If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
                _toolpathGroup.Children.Remove(_cutViewModel)
            End If
            _cutViewModel = Nothing
            _cutViewHeightmap = Nothing
            ' Bring back the work envelope and the trail that HideAllLineVisuals took out.
            If _builder IsNot Nothing Then SetChildVisible(_workEnvelope, _toolpathGroup, True)
            If _completedTrailLines IsNot Nothing Then SetChildVisible(_completedTrailLines, _toolpathGroup, True)
            ' Restore line visuals
            If _scrubMode Then
                ' Re-enter scrub mode which rebuilds scrub geometry
                ' Clearing the flag stops ShowUpToLine from skipping the same index, so it hides
                ' the originals and rebuilds the scrub lines.
                _scrubMode = False
                ShowUpToLine(_scrubLineIndex)
            Else
                ' Restore original cut lines (respecting per-tool visibility)
                For Each entry In _toolCutLines
                    Dim visible = Not _toolVisibility.ContainsKey(entry.Key) OrElse _toolVisibility(entry.Key)
                    For Each lv In entry.Value
                        If visible AndAlso Not _toolpathGroup.Children.Contains(lv) Then
                            _toolpathGroup.Children.Add(lv)
                        End If
                    Next
                Next
                If _showRapids AndAlso _rapidLines IsNot Nothing Then
                    If Not _toolpathGroup.Children.Contains(_rapidLines) Then
                        _toolpathGroup.Children.Add(_rapidLines)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>Apply segments to the heightmap and rebuild the 3D stock mesh.</summary>
    Private Sub RebuildCutViewMesh()
        If _cutViewHeightmap Is Nothing OrElse _builder Is Nothing Then Exit Sub

        ' Integer.MaxValue applies every segment when not scrubbing.
        Dim scrubLine = If(_scrubMode, _scrubLineIndex, Integer.MaxValue)
        _cutViewHeightmap.ApplySegments(_builder.CutSegments, _builder.CutSegmentLineMap, scrubLine)
        Dim vertMesh As MeshGeometry3D = Nothing
        Dim toolMesh As MeshGeometry3D = Nothing
        _cutViewHeightmap.BuildMeshes(vertMesh, toolMesh)
        Dim stockModel = _cutViewHeightmap.CreateModel(vertMesh, toolMesh)

        If _cutViewModel IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_cutViewModel) Then
            _toolpathGroup.Children.Remove(_cutViewModel)
        End If
        _cutViewModel = New ModelVisual3D With {.Content = stockModel}
        _toolpathGroup.Children.Add(_cutViewModel)
    End Sub

    ''' <summary>Set per-tool cutting profiles for tool-based material removal in cut view.</summary>
    Public Sub SetToolProfiles(profiles As Dictionary(Of Integer, ToolCutProfile))
        _cutViewToolProfiles = profiles
        _toolModelMesh = Nothing
        If _cutViewHeightmap IsNot Nothing Then
            _cutViewHeightmap.ToolProfiles = profiles
            ' New profiles change how segments cut, so the cached cut state is dropped.
            _cutViewHeightmap.InvalidateCache()
        End If
        If _cutViewEnabled Then RebuildCutViewMesh()
    End Sub

    ''' <summary>Update the stock color in the cut view model.</summary>
    Public Sub UpdateCutViewColor(c As Color)
        _cutViewColor = c
        If _cutViewHeightmap IsNot Nothing Then _cutViewHeightmap.StockColor = c
        If _cutViewEnabled Then RebuildCutViewMesh()
    End Sub

    Private Sub HideAllLineVisuals()
        For Each lv In _cutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        For Each lv In _scrubCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        For Each lv In _dimmedCutLines
            If _toolpathGroup.Children.Contains(lv) Then _toolpathGroup.Children.Remove(lv)
        Next
        If _rapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_rapidLines) Then
            _toolpathGroup.Children.Remove(_rapidLines)
        End If
        If _scrubRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_scrubRapidLines) Then
            _toolpathGroup.Children.Remove(_scrubRapidLines)
        End If
        If _dimmedRapidLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_dimmedRapidLines) Then
            _toolpathGroup.Children.Remove(_dimmedRapidLines)
        End If
        If _completedTrailLines IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_completedTrailLines) Then
            _toolpathGroup.Children.Remove(_completedTrailLines)
        End If
        ClearHighlight()
        ' Hide work envelope in cut view
        If _workEnvelope IsNot Nothing AndAlso _toolpathGroup.Children.Contains(_workEnvelope) Then
            _toolpathGroup.Children.Remove(_workEnvelope)
        End If
    End Sub

#End Region

#Region "Zoom Clamping Code"
    ''' <summary>
    '''   Clamp the camera distance to a sane range and refresh the scale bar.
    ''' </summary>
    Private Sub OnCameraChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        If _clampingZoom Then Exit Sub
        Dim cam = TryCast(_viewport.Camera, PerspectiveCamera)
        If cam IsNot Nothing Then
            Dim dist = cam.LookDirection.Length
            ' Clamp: can't zoom closer than 0.5mm or farther than 5000mm
            If dist < 0.5 OrElse dist > 5000 Then
                ' Assigning LookDirection below can raise CameraChanged again. The flag makes that
                ' nested call return at once instead of clamping twice.
                _clampingZoom = True
                Dim clamped = Math.Max(0.5, Math.Min(5000, dist))
                Dim dir = cam.LookDirection
                dir.Normalize()
                cam.LookDirection = New Vector3D(dir.X * clamped, dir.Y * clamped, dir.Z * clamped)
                _clampingZoom = False
            End If
        End If
        UpdateScaleBar()
    End Sub

    ''' <summary>Recalculate the 2D canvas scale bar based on current camera and geometry.</summary>
    Private Sub UpdateScaleBar()
        If _overlayCanvas Is Nothing OrElse _viewport Is Nothing Then Exit Sub
        Dim vp = _viewport.Viewport
        If vp Is Nothing OrElse _overlayCanvas.ActualWidth <= 0 Then Exit Sub

        ' Reference point: center of toolpath bounds in world coordinates
        Dim refPt As Point3D
        If _builder IsNot Nothing Then
            refPt = New Point3D(
                (_builder.BoundsMin.X + _builder.BoundsMax.X) / 2 + _wcoX,
                (_builder.BoundsMin.Y + _builder.BoundsMax.Y) / 2 + _wcoY,
                (_builder.BoundsMin.Z + _builder.BoundsMax.Z) / 2 + _wcoZ)
        Else
            refPt = New Point3D(_wcoX, _wcoY, _wcoZ)
        End If

        ' Get the camera's screen-space "right" axis: cross(lookDir, upDir)
        Dim cam = DirectCast(_viewport.Camera, PerspectiveCamera)
        Dim look = cam.LookDirection
        look.Normalize()
        Dim up = cam.UpDirection
        up.Normalize()
        Dim right = Vector3D.CrossProduct(look, up)
        ' When the look direction is parallel to up, the cross product is zero and there is no
        ' screen-right axis to measure.
        If right.Length < 0.0001 Then Exit Sub
        right.Normalize()

        ' Project a 100mm segment along the screen-right axis to measure pixels-per-mm
        Dim pt2D_A = Viewport3DHelper.Point3DtoPoint2D(vp, refPt)
        Dim pt3D_B = refPt + right * 100.0
        Dim pt2D_B = Viewport3DHelper.Point3DtoPoint2D(vp, pt3D_B)

        Dim pxDist = Math.Sqrt((pt2D_B.X - pt2D_A.X) * (pt2D_B.X - pt2D_A.X) +
                                 (pt2D_B.Y - pt2D_A.Y) * (pt2D_B.Y - pt2D_A.Y))
        ' Prevents dividing by zero when the 100 mm probe projects to almost the same pixel.
        If pxDist < 0.001 Then Exit Sub
        Dim pxPerMm = pxDist / 100.0

        ' Choose a "nice" round length for the scale bar (target ~120 px)
        Dim targetPx As Double = 120
        Dim idealMm = targetPx / pxPerMm
        ' Snap to 1/2/5 × 10^n
        If idealMm <= 0 Then Exit Sub
        ' Snaps the raw length to 1, 2 or 5 times a power of ten. For example, at 2.4 px/mm the
        ' ideal length is 120 / 2.4 = 50 mm, so the magnitude is 10, normalized is 5.0 and the bar
        ' is 50 mm (120 px). At 4.3 px/mm the ideal is about 27.9 mm, normalized is 2.79, and the
        ' bar is 20 mm (86 px).
        Dim magnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(idealMm)))
        Dim normalized = idealMm / magnitude
        Dim niceMm As Double
        If normalized < 1.5 Then
            niceMm = magnitude
        ElseIf normalized < 3.5 Then
            niceMm = 2 * magnitude
        Else
            niceMm = 5 * magnitude
        End If

        Dim barPx = niceMm * pxPerMm

        ' Format the label
        Dim labelText As String
        If niceMm >= 1000 Then
            ' 1000 mm and above are shown in metres, so 1000 becomes "1 m".
            labelText = (niceMm / 1000.0).ToString("G") & " m"
        Else
            labelText = niceMm.ToString("G") & " mm"
        End If

        ' Position: top-right corner with 15px margin
        Dim canvasW = _overlayCanvas.ActualWidth
        Dim margin As Double = 15
        Dim capH As Double = 6
        ' With margin 15 and caps 6 high, the bar sits at y = 15 + 3 + 14 = 32. That leaves room
        ' for the label above it, whose top is at 15.
        Dim barY = margin + capH / 2 + 14
        Dim barXR = canvasW - margin
        Dim barXL = barXR - barPx

        _scaleBarLine.X1 = barXL
        _scaleBarLine.Y1 = barY
        _scaleBarLine.X2 = barXR
        _scaleBarLine.Y2 = barY
        _scaleBarCapL.X1 = barXL
        _scaleBarCapL.Y1 = barY - capH / 2
        _scaleBarCapL.X2 = barXL
        _scaleBarCapL.Y2 = barY + capH / 2
        _scaleBarCapR.X1 = barXR
        _scaleBarCapR.Y1 = barY - capH / 2
        _scaleBarCapR.X2 = barXR
        _scaleBarCapR.Y2 = barY + capH / 2

        _scaleBarText.Text = labelText

        ' Center text above the bar
        _scaleBarText.Measure(New System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim textW = _scaleBarText.DesiredSize.Width
        Canvas.SetLeft(_scaleBarText, barXL + (barPx - textW) / 2)
        Canvas.SetTop(_scaleBarText, margin)
    End Sub

#End Region

End Class
