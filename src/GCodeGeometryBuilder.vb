' Turns a list of G-code text lines into 3D line segments for drawing a toolpath. Rapid moves and
' cutting moves go into separate lists, and each list is paired with a list holding the source
' line index of every segment. Build is the entry point: it resets all state, then tracks the
' modal motion, absolute or incremental mode, tool and S value line by line. Straight moves go to
' AddSegment and arcs go to BuildArcSegments, which cuts them into short chords; very large cut
' lists are then thinned by DecimateCutSegments. While segments are added, Build gathers bounds,
' the Z and S ranges of cut moves, the tools seen and the line of each tool change. The lookup and
' colour methods read that state, so they give meaningful results only after Build has run.
Imports System.Windows.Media.Media3D
Public Class GCodeGeometryBuilder

    ''' <summary>
    ''' One drawn segment from P1 to P2, with the tool and S value in force when its line ran; every
    ''' segment built here carries its end point's Z as ZDepth.
    ''' </summary>
    Public Structure LineSegment3D
        Public P1 As Point3D
        Public P2 As Point3D
        Public IsRapid As Boolean
        Public ZDepth As Double
        Public ToolNumber As Integer
        Public SValue As Double
    End Structure

    ''' <summary>
    ''' Rapid moves in the order their lines were read; entry n pairs with entry n of
    ''' _RapidSegmentLineMap.
    ''' </summary>
    Private _RapidSegments As List(Of LineSegment3D)
    Public ReadOnly Property RapidSegments() As List(Of LineSegment3D)
        Get
            Return _RapidSegments
        End Get
    End Property
    Private _CutSegments As List(Of LineSegment3D)
    ''' <summary>
    ''' The setter lets a caller swap the cut list, but GetPositionAtLine reads this list at the
    ''' indexes it finds in _CutSegmentLineMap, so the two must be replaced together, kept the same
    ''' length and keep their line indexes in non-decreasing order.
    ''' </summary>
    Public Property CutSegments() As List(Of LineSegment3D)
        Get
            Return _CutSegments
        End Get
        Set(ByVal value As List(Of LineSegment3D))
            _CutSegments = value
        End Set
    End Property
    ''' <summary>
    ''' Bounds cover only the end point of each line that ran under a motion mode; chord points
    ''' inside an arc and positions set before the first motion mode are not included.
    ''' </summary>
    Private _BoundsMin As Point3D
    Public ReadOnly Property BoundsMin() As Point3D
        Get
            Return _BoundsMin
        End Get
    End Property
    Private _BoundsMax As Point3D
    Public ReadOnly Property BoundsMax() As Point3D
        Get
            Return _BoundsMax
        End Get
    End Property
    ''' <summary>
    ''' Z range of cut segments only, since rapids never widen it; it holds the constructor's
    ''' sentinels until Build swaps any untouched ones for 0.
    ''' </summary>
    Private _MinZ As Double
    Public ReadOnly Property MinZ() As Double
        Get
            Return _MinZ
        End Get
    End Property
    Private _MaxZ As Double
    Public ReadOnly Property MaxZ() As Double
        Get
            Return _MaxZ
        End Get
    End Property
    Private _LineCount As Integer
    Public ReadOnly Property LineCount() As Integer
        Get
            Return _LineCount
        End Get
    End Property

    Private _CutSegmentLineMap As List(Of Integer)
    Public Property CutSegmentLineMap() As List(Of Integer)
        Get
            Return _CutSegmentLineMap
        End Get
        Set(ByVal value As List(Of Integer))
            _CutSegmentLineMap = value
        End Set
    End Property
    Private _RapidSegmentLineMap As List(Of Integer)
    Public ReadOnly Property RapidSegmentLineMap() As List(Of Integer)
        Get
            Return _RapidSegmentLineMap
        End Get
    End Property

    ''' <summary>
    ''' S range over cut segments whose S is above zero; zero or negative S is left out, and if
    ''' nothing is left both ends become 0 after Build.
    ''' </summary>
    Private _MinS As Double
    Public ReadOnly Property MinS() As Double
        Get
            Return _MinS
        End Get
    End Property

    Private _MaxS As Double
    Public ReadOnly Property MaxS() As Double
        Get
            Return _MaxS
        End Get
    End Property

    ''' <summary>
    ''' Distinct tool numbers in first-seen order; Build adds 0 when motions exist but no T word
    ''' parsed.
    ''' </summary>
    Private _ToolNumbers As New List(Of Integer)
    Public ReadOnly Property ToolNumbers() As List(Of Integer)
        Get
            Return _ToolNumbers
        End Get
    End Property

    ''' <summary>
    ''' Entries are appended in line order, so keys never decrease, which GetToolAtLine's binary
    ''' search depends on; two T words on one line give two entries with the same key.
    ''' </summary>
    Private _ToolChangeMap As New List(Of KeyValuePair(Of Integer, Integer)) ' lineIndex -> toolNumber
    Public ReadOnly Property ToolChangeMap() As List(Of KeyValuePair(Of Integer, Integer))
        Get
            Return _ToolChangeMap
        End Get
    End Property

    ''' <summary>Returns True if this looks like a laser/fiber job (single tool, S values present)</summary>
    Public ReadOnly Property IsLaserJob() As Boolean
        Get
            If _ToolNumbers.Count > 1 Then Return False
            If _MaxS <= 0 Then Return False
            ' Example: one tool with S from 200 to 1000 counts as laser; one tool at a constant S
            ' 1000 cutting from Z -5 to 0 (range 5) does not, while the same constant S over a Z
            ' range under 1 does.
            Return _MinS <> _MaxS OrElse (_MaxZ - _MinZ) < 1.0
        End Get
    End Property

    ''' <summary>
    ''' Target chord length for arcs; every Build call overwrites it.
    ''' </summary>
    Private _arcSegmentLength As Double = 1.0

    Public Sub New()
        _RapidSegments = New List(Of LineSegment3D)
        _CutSegments = New List(Of LineSegment3D)
        _CutSegmentLineMap = New List(Of Integer)
        _RapidSegmentLineMap = New List(Of Integer)
        ' The reversed sentinels let the first cut segment set both ends of each range.
        _MinZ = Double.MaxValue
        _MaxZ = Double.MinValue
        _MinS = Double.MaxValue
        _MaxS = Double.MinValue
    End Sub

    ''' <summary>
    ''' Each call starts from empty lists, so two programs never mix. Position and modal state carry
    ''' from line to line, starting at the origin, G90, no motion mode, tool 0 and S 0.
    ''' </summary>
    Public Sub Build(ByVal gcodeLines As List(Of String), Optional ByVal arcSegmentLength As Double = 1.0)
        _arcSegmentLength = arcSegmentLength
        _RapidSegments.Clear()
        _CutSegments.Clear()
        _CutSegmentLineMap.Clear()
        _RapidSegmentLineMap.Clear()
        _MinZ = Double.MaxValue
        _MaxZ = Double.MinValue
        _MinS = Double.MaxValue
        _MaxS = Double.MinValue
        _ToolNumbers.Clear()
        _ToolChangeMap.Clear()

        ' cur is where the machine stands before a line; next starts as a copy of cur so an axis
        ' the line omits keeps its value.
        Dim curX As Double = 0
        Dim curY As Double = 0
        Dim curZ As Double = 0
        Dim nextX As Double = 0
        Dim nextY As Double = 0
        Dim nextZ As Double = 0
        Dim isAbsolute As Boolean = True
        Dim lastMotion As String = ""
        Dim currentTool As Integer = 0
        Dim currentS As Double = 0

        ' Local bounds; a minX still at MaxValue after the loop means no line ran under a motion
        ' mode.
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim minZ As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue
        Dim maxZ As Double = Double.MinValue

        ' Counts every line, blanks and comments included, so it matches the caller's line
        ' numbering used by the maps.
        _LineCount = gcodeLines.Count
        For lineIdx As Integer = 0 To gcodeLines.Count - 1
            ' Uppercasing lets the token tests match lower-case words such as g1 x5.
            Dim line As String = gcodeLines(lineIdx).Trim().ToUpper()
            If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("(") OrElse line.StartsWith(";") OrElse line.StartsWith("%") Then Continue For

            Dim tokens() As String = SplitTokens(line)
            If tokens.Length = 0 Then Continue For

            ' Arc words apply to their own line only; rValue stays NaN unless an R word parses.
            Dim motion As String = ""
            Dim iOffset As Double = 0
            Dim jOffset As Double = 0
            Dim rValue As Double = Double.NaN
            Dim haveI As Boolean = False
            Dim haveJ As Boolean = False
            Dim haveR As Boolean = False
            nextX = curX
            nextY = curY
            nextZ = curZ

            ' Words are handled left to right, so G90 or G91 affects only the axis words after it
            ' on the same line: "G91 X5" moves by 5, while "X5 G91" uses the mode in force before.
            For Each tok As String In tokens
                If tok.StartsWith("G") AndAlso tok.Length >= 2 Then
                    Dim gNum As Integer = -1
                    ' NumberStyles.None accepts only digits, so G01 reads as 1 while G1.5 or G-1
                    ' are ignored; other G codes leave all state unchanged.
                    If Integer.TryParse(tok.Substring(1), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, gNum) Then
                        Select Case gNum
                            Case 0 : motion = "G0"
                            Case 1 : motion = "G1"
                            Case 2 : motion = "G2"
                            Case 3 : motion = "G3"
                            Case 90 : isAbsolute = True
                            Case 91 : isAbsolute = False
                        End Select
                    End If
                ElseIf tok.StartsWith("X") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        ' In G91 each axis word is added to the running target, so X5 from X10
                        ' gives X15.
                        If isAbsolute Then nextX = v Else nextX += v
                    End If
                ElseIf tok.StartsWith("Y") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        If isAbsolute Then nextY = v Else nextY += v
                    End If
                ElseIf tok.StartsWith("Z") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        If isAbsolute Then nextZ = v Else nextZ += v
                    End If
                ElseIf tok.StartsWith("I") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        iOffset = v : haveI = True
                    End If
                ElseIf tok.StartsWith("J") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        jOffset = v : haveJ = True
                    End If
                ElseIf tok.StartsWith("R") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        rValue = v : haveR = True
                    End If
                ElseIf tok.StartsWith("T") AndAlso tok.Length > 1 Then
                    Dim v As Integer
                    If Integer.TryParse(tok.Substring(1), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, v) Then
                        currentTool = v
                        If Not _ToolNumbers.Contains(v) Then _ToolNumbers.Add(v)
                        ' A T word is recorded on every occurrence, even if it names the tool
                        ' already in use.
                        _ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(lineIdx, v))
                    End If
                ElseIf tok.StartsWith("S") AndAlso tok.Length > 1 Then
                    Dim v As Double
                    If Double.TryParse(tok.Substring(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
                        ' S persists until the next S word and is stamped on every later segment.
                        currentS = v
                    End If
                End If
            Next

            ' Motion is modal, so a line holding only coordinates repeats the last G0 to G3.
            If motion <> "" Then lastMotion = motion

            If lastMotion = "" Then
                ' No active motion mode — no position data yet, initialize only
                curX = nextX : curY = nextY : curZ = nextZ
                Continue For
            End If

            ' Check if position actually changed (compare actual coordinates, not just present tokens)
            Dim posChanged As Boolean = (nextX <> curX OrElse nextY <> curY OrElse nextZ <> curZ)

            Select Case lastMotion
                Case "G0"
                    ' G0 can be a standalone tool selection with no position — skip it
                    If posChanged Then
                        AddSegment(New Point3D(curX, curY, curZ), New Point3D(nextX, nextY, nextZ), True, nextZ, lineIdx, currentTool, currentS)
                    End If
                Case "G1"
                    If posChanged Then
                        AddSegment(New Point3D(curX, curY, curZ), New Point3D(nextX, nextY, nextZ), False, nextZ, lineIdx, currentTool, currentS)
                    End If
                Case "G2", "G3"
                    ' Arcs are passed on even when the end equals the start, because that case
                    ' means a full circle.
                    BuildArcSegments(curX, curY, curZ, nextX, nextY, nextZ, iOffset, jOffset, rValue, haveI, haveJ, haveR, lastMotion = "G2", lineIdx, currentTool, currentS)
            End Select

            ' Bounds take the line's end point even when the position did not change.
            UpdateBounds(nextX, nextY, nextZ, minX, minY, minZ, maxX, maxY, maxZ)
            curX = nextX : curY = nextY : curZ = nextZ
        Next

        If minX = Double.MaxValue Then
            _BoundsMin = New Point3D(0, 0, 0)
            ' A default 100 by 100 by 10 box gives a viewer something to frame when no motion was
            ' found.
            _BoundsMax = New Point3D(100, 100, 10)
        Else
            _BoundsMin = New Point3D(minX, minY, minZ)
            _BoundsMax = New Point3D(maxX, maxY, maxZ)
        End If

        ' Swapping untouched sentinels for 0 keeps the colour functions' ranges finite.
        If _MinZ = Double.MaxValue Then _MinZ = 0
        If _MaxZ = Double.MinValue Then _MaxZ = 0
        If _MinS = Double.MaxValue Then _MinS = 0
        If _MaxS = Double.MinValue Then _MaxS = 0

        ' If no tool numbers found and we have motions, add a default
        If _ToolNumbers.Count = 0 AndAlso (_CutSegments.Count > 0 OrElse _RapidSegments.Count > 0) Then
            _ToolNumbers.Add(0)
        End If
        ' If no tool changes recorded, add an initial entry
        If _ToolChangeMap.Count = 0 Then
            _ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(0, If(_ToolNumbers.Count > 0, _ToolNumbers(0), 0)))
        End If

        ' Decimate optimization: merge collinear consecutive segments with same tool/S
        ' to prevent 3D lag on massive files (millions of segments)
        If _CutSegments.Count > 100000 Then
            ' Only the cut list and its map are thinned; rapids and their map are left as built.
            DecimateCutSegments()
        End If
    End Sub

    ''' <summary>
    ''' Merges consecutive collinear cut segments that share the same tool number
    ''' and S value into a single segment. This dramatically reduces segment count
    ''' for linear G-code toolpaths while preserving all end-point positions used
    ''' for visited/unvisited coloring.
    ''' </summary>
    Private Sub DecimateCutSegments()
        ' The old lists stay intact while new ones fill, and the fields switch only at the end, so
        ' a reference taken earlier from CutSegments still points to the undecimated list.
        Dim orig As List(Of LineSegment3D) = _CutSegments
        Dim origMap As List(Of Integer) = _CutSegmentLineMap
        Dim decSegs As New List(Of LineSegment3D)(orig.Count \ 2)
        Dim decMap As New List(Of Integer)(orig.Count \ 2)

        Dim i As Integer = 0
        ' i always points at the first unmerged segment; each pass emits at most one segment and
        ' jumps i to j, so output order and the sorted line map are preserved.
        While i < orig.Count
            Dim seg As LineSegment3D = orig(i)
            Dim startLine As Integer = origMap(i)

            ' Current segment direction
            Dim dx As Double = seg.P2.X - seg.P1.X
            Dim dy As Double = seg.P2.Y - seg.P1.Y
            Dim dz As Double = seg.P2.Z - seg.P1.Z
            Dim lenSq As Double = dx * dx + dy * dy + dz * dz

            ' Skip zero-length segments
            If lenSq < 0.0001 Then
                i += 1
                Continue While
            End If

            ' Look ahead for collinear segments with same properties
            Dim endPt As Point3D = seg.P2
            ' Candidates are compared with this first piece's unit direction, not the previous
            ' piece's, so small turns cannot add up across a merged run.
            Dim ux As Double = dx, uy As Double = dy, uz As Double = dz
            Dim segLen As Double = Math.Sqrt(lenSq)
            ux /= segLen : uy /= segLen : uz /= segLen
            Dim accumLen As Double = segLen ' total length accumulated so far
            Dim j As Integer = i + 1
            While j < orig.Count
                Dim nextSeg As LineSegment3D = orig(j)
                ' Must have same tool, same S value, and connect to current end point
                If nextSeg.ToolNumber <> seg.ToolNumber OrElse
                   nextSeg.SValue <> seg.SValue OrElse
                   Math.Abs(nextSeg.P1.X - endPt.X) > 0.001 OrElse
                   Math.Abs(nextSeg.P1.Y - endPt.Y) > 0.001 OrElse
                   Math.Abs(nextSeg.P1.Z - endPt.Z) > 0.001 Then
                    Exit While
                End If
                ' Check direction is same (dot product ~ 1.0)
                Dim ndx As Double = nextSeg.P2.X - nextSeg.P1.X
                Dim ndy As Double = nextSeg.P2.Y - nextSeg.P1.Y
                Dim ndz As Double = nextSeg.P2.Z - nextSeg.P1.Z
                Dim nLen As Double = Math.Sqrt(ndx * ndx + ndy * ndy + ndz * ndz)
                ' A near-zero candidate is absorbed without moving endPt or adding length.
                If nLen < 0.0001 Then
                    j += 1
                    Continue While
                End If
                ' Dividing by nLen turns the dot product into the cosine of the angle between the
                ' two directions.
                Dim dot As Double = (ux * ndx + uy * ndy + uz * ndz) / nLen
                ' Example: unit-length pieces in a straight row start with accumLen 1, so 49 more
                ' fit before the 50 cap; the next piece begins a new merged segment.
                If dot < 0.9998 OrElse accumLen + nLen > 50.0 Then  ' ~1 degree tolerance, 50mm max merged length
                    Exit While
                End If
                endPt = nextSeg.P2
                accumLen += nLen
                j += 1
            End While

            ' Add decimated segment
            Dim merged As LineSegment3D
            ' Example: (0,0,0)-(1,0,0) and (1,0,0)-(2,0,0) with the same tool and S become
            ' (0,0,0)-(2,0,0), mapped to the first piece's line.
            merged.P1 = seg.P1
            merged.P2 = endPt
            merged.IsRapid = False
            ' The merged segment's ZDepth is the Z of its end point, and it keeps the first piece's
            ' line index. Later pieces' lines no longer appear in the map.
            merged.ZDepth = endPt.Z
            merged.ToolNumber = seg.ToolNumber
            merged.SValue = seg.SValue
            decSegs.Add(merged)
            decMap.Add(startLine)

            i = j
        End While

        _CutSegments = decSegs
        _CutSegmentLineMap = decMap
    End Sub

    ''' <summary>
    ''' The segment and its line index are appended to the matching list and map in the same step,
    ''' which keeps each pair equal in length. Only cut segments feed the Z and S ranges.
    ''' </summary>
    Private Sub AddSegment(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal isRapid As Boolean, ByVal zDepth As Double, ByVal lineIdx As Integer, ByVal toolNum As Integer, ByVal sVal As Double)
        Dim seg As New LineSegment3D With {
            .P1 = p1, .P2 = p2, .IsRapid = isRapid, .ZDepth = zDepth,
            .ToolNumber = toolNum, .SValue = sVal
        }
        If isRapid Then
            _RapidSegments.Add(seg)
            _RapidSegmentLineMap.Add(lineIdx)
        Else
            _CutSegments.Add(seg)
            _CutSegmentLineMap.Add(lineIdx)
            If zDepth < _MinZ Then _MinZ = zDepth
            If zDepth > _MaxZ Then _MaxZ = zDepth
            If sVal > 0 Then
                If sVal < _MinS Then _MinS = sVal
                If sVal > _MaxS Then _MaxS = sVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' Approximates a G2 or G3 in the XY plane by chords, with Z moving linearly from start to end,
    ''' so a Z change gives a helix. The centre comes from I/J when either is present, with R then
    ''' ignored, or else from R. If neither yields a usable circle, the move becomes one straight
    ''' cut segment.
    ''' </summary>
    Private Sub BuildArcSegments(ByVal startX As Double, ByVal startY As Double, ByVal startZ As Double,
                                 ByVal endX As Double, ByVal endY As Double, ByVal endZ As Double,
                                 ByVal iOff As Double, ByVal jOff As Double, ByVal rVal As Double,
                                 ByVal haveI As Boolean, ByVal haveJ As Boolean, ByVal haveR As Boolean,
                                 ByVal isCW As Boolean, ByVal lineIdx As Integer, ByVal toolNum As Integer, ByVal sVal As Double)
        Dim cx, cy, r As Double
        Dim arcPossible As Boolean = True

        If haveI OrElse haveJ Then
            cx = startX + iOff
            cy = startY + jOff
            r = Math.Sqrt(iOff * iOff + jOff * jOff)
        ElseIf haveR Then
            Dim dx As Double = endX - startX
            Dim dy As Double = endY - startY
            Dim chord As Double = Math.Sqrt(dx * dx + dy * dy)
            ' With start and end at the same XY, R cannot fix a centre.
            If chord <= 0 Then arcPossible = False
            ' A negative R asks for the arc longer than a half turn; its centre lies across the chord.
            Dim absR As Double = Math.Abs(rVal)
            ' A radius shorter than half the chord cannot reach both ends; the small tolerance
            ' lets a half circle through despite rounding.
            If arcPossible AndAlso absR < chord / 2.0 - 0.000001 Then arcPossible = False
            If arcPossible Then
                Dim mx As Double = (startX + endX) / 2.0
                Dim my As Double = (startY + endY) / 2.0
                ' h is the distance from the chord midpoint to the centre along the chord's left
                ' normal (px, py). Example: (0,0) to (10,0) with R13 gives chord 10 and h 12. The
                ' centre is (5,12) for G3 and (5,-12) for G2; R-13 swaps them.
                Dim h As Double = Math.Sqrt(Math.Max(0, absR * absR - chord * chord / 4.0))
                Dim px As Double = -dy / chord
                Dim py As Double = dx / chord
                ' The sign flips once for clockwise and again for negative R, so G2 with R-13
                ' lands on the same side as G3 with R13.
                If isCW Xor rVal < 0 Then h = -h
                cx = mx + px * h
                cy = my + py * h
                r = absR
            Else
                cx = 0 : cy = 0 : r = 0
            End If
        Else
            arcPossible = False : cx = 0 : cy = 0 : r = 0
        End If

        If Not arcPossible OrElse Double.IsNaN(r) OrElse Double.IsInfinity(r) OrElse r <= 0.000001 Then
            ' The straight fallback is skipped when the move has no length at all.
            If startX <> endX OrElse startY <> endY OrElse startZ <> endZ Then
                AddSegment(New Point3D(startX, startY, startZ), New Point3D(endX, endY, endZ), False, endZ, lineIdx, toolNum, sVal)
            End If
            Return
        End If

        ' Angles are measured around the centre, in radians from the +X direction.
        Dim startAngle As Double = Math.Atan2(startY - cy, startX - cx)
        Dim endAngle As Double = Math.Atan2(endY - cy, endX - cx)
        Dim sweep As Double = endAngle - startAngle
        ' Force a full circle when the arc ends where it starts
        If Math.Abs(startX - endX) < 0.0001 AndAlso Math.Abs(startY - endY) < 0.0001 AndAlso
           (haveI OrElse haveJ OrElse haveR) Then
            sweep = If(isCW, -2 * Math.PI, 2 * Math.PI)
        Else
            ' Example: start angle 0 and end angle pi/2: G3 keeps sweep pi/2 (a quarter turn
            ' counterclockwise), while G2 gives pi/2 - 2pi = -3pi/2, the three-quarter turn
            ' clockwise.
            If isCW AndAlso sweep >= 0 Then sweep -= 2 * Math.PI
            If Not isCW AndAlso sweep <= 0 Then sweep += 2 * Math.PI
        End If

        Dim arcDistance As Double = Math.Abs(sweep * r)
        ' Example: a quarter circle of r 10 is about 15.71 long, so a length of 1 gives 16 chords;
        ' a full circle of radius 0.5 (about 3.14 long) still gets the minimum of 4.
        Dim numSegments As Integer = Math.Max(4, CInt(Math.Ceiling(arcDistance / _arcSegmentLength)))

        Dim prevPt As Point3D = New Point3D(startX, startY, startZ)
        For s As Integer = 1 To numSegments
            ' t runs from 1/n to 1, so the start point is not repeated and each chord begins where
            ' the previous one ended.
            Dim t As Double = s / numSegments
            Dim angle As Double = startAngle + sweep * t
            ' The last point is taken on the circle at the end angle rather than copied from the
            ' end coordinates.
            Dim px As Double = cx + r * Math.Cos(angle)
            Dim py As Double = cy + r * Math.Sin(angle)
            Dim pz As Double = startZ + (endZ - startZ) * t
            Dim pt As Point3D = New Point3D(px, py, pz)
            ' Every chord is a cut segment with the same line index, so one arc line adds several
            ' equal entries to the map.
            AddSegment(prevPt, pt, False, pz, lineIdx, toolNum, sVal)
            prevPt = pt
        Next
    End Sub

    Private Sub UpdateBounds(ByVal x As Double, ByVal y As Double, ByVal z As Double,
                             ByRef minX As Double, ByRef minY As Double, ByRef minZ As Double,
                             ByRef maxX As Double, ByRef maxY As Double, ByRef maxZ As Double)
        ' Build keeps its bounds in locals passed ByRef and copies them to the fields after the
        ' loop.
        If x < minX Then minX = x
        If y < minY Then minY = y
        If z < minZ Then minZ = z
        If x > maxX Then maxX = x
        If y > maxY Then maxY = y
        If z > maxZ Then maxZ = z
    End Sub

    Public Function GetDepthColor(ByVal z As Double) As System.Windows.Media.Color
        ' A flat or unset cut Z range yields LimeGreen. Otherwise z maps through four equal bands,
        ' lowest blue then cyan, green, yellow and highest red, with one channel ramping in each.
        ' Example: a z midway gives t 0.5, the start of the third band, pure green (0,255,0).
        ' Values outside the range are clamped.
        If _MaxZ <= _MinZ Then Return System.Windows.Media.Colors.LimeGreen
        Dim t As Double = (z - _MinZ) / (_MaxZ - _MinZ)
        t = Math.Max(0.0, Math.Min(1.0, t))
        If t < 0.25 Then
            Dim u As Double = t / 0.25
            Return System.Windows.Media.Color.FromRgb(0, CByte(u * 255), 255)
        ElseIf t < 0.5 Then
            Dim u As Double = (t - 0.25) / 0.25
            Return System.Windows.Media.Color.FromRgb(0, 255, CByte(255 * (1 - u)))
        ElseIf t < 0.75 Then
            Dim u As Double = (t - 0.5) / 0.25
            Return System.Windows.Media.Color.FromRgb(CByte(255 * u), 255, 0)
        Else
            Dim u As Double = (t - 0.75) / 0.25
            Return System.Windows.Media.Color.FromRgb(255, CByte(255 * (1 - u)), 0)
        End If
    End Function

    ''' <summary>Returns a color for the given S value based on the MinS/MaxS range.</summary>
    Public Function GetSColor(ByVal s As Double) As System.Windows.Media.Color
        ' An equal or unset S range gives a fixed colour.
        If _MaxS <= _MinS Then Return System.Windows.Media.Color.FromRgb(220, 80, 40)
        Dim t As Double = (s - _MinS) / (_MaxS - _MinS)
        t = Math.Max(0.0, Math.Min(1.0, t))
        ' Two bands run from pale (255,255,180) at t 0 to orange (255,140,0) at t 0.5 and dark red
        ' (180,0,0) at t 1. Example: MinS 100, MaxS 900 and S 500 give t 0.5, orange.
        If t < 0.5 Then
            Dim u As Double = t / 0.5
            Return System.Windows.Media.Color.FromRgb(255, CByte(255 - u * 115), CByte(180 - u * 180))
        Else
            Dim u As Double = (t - 0.5) / 0.5
            Return System.Windows.Media.Color.FromRgb(CByte(255 - u * 75), CByte(140 - u * 140), 0)
        End If
    End Function

    Private Shared Function SplitTokens(ByVal line As String) As String()
        ' Everything from the first ; and then from the first ( onward is dropped, and an empty
        ' remainder yields an empty array. A space is then put before each letter not already
        ' preceded by whitespace before splitting on spaces. Example: "G1X10.5Y-2 ;MOVE" becomes
        ' G1, X10.5 and Y-2.
        Dim commentIdx As Integer = line.IndexOf(";"c)
        If commentIdx >= 0 Then line = line.Substring(0, commentIdx)
        Dim parenIdx As Integer = line.IndexOf("("c)
        If parenIdx >= 0 Then line = line.Substring(0, parenIdx)
        line = line.Trim()
        If String.IsNullOrEmpty(line) Then Return Array.Empty(Of String)()

        Dim sb As New System.Text.StringBuilder(line.Length + 20)
        For i As Integer = 0 To line.Length - 1
            Dim ch As Char = line(i)
            If i > 0 AndAlso Char.IsLetter(ch) AndAlso Not Char.IsWhiteSpace(line(i - 1)) Then
                sb.Append(" "c)
            End If
            sb.Append(ch)
        Next
        Return sb.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Returns the toolpath position at or before the given G-code line index.
    ''' Uses binary search for O(log n) performance instead of linear scan.
    ''' Checks both cut and rapid map, returning whichever has the higher line index &lt;= target.
    ''' </summary>
    Public Function GetPositionAtLine(ByVal lineIndex As Integer) As Point3D
        ' Each binary search finds the last map entry whose line is at or before lineIndex, and
        ' the result is that segment's end point, which for an arc line is its last chord end. If
        ' both lists match, the higher line wins; a tie keeps the cut result, since the rapid one
        ' must be strictly higher. Before any segment the result is the origin. After decimation,
        ' a line inside a merged run returns the run's far end.
        Dim bestLine As Integer = -1
        Dim bestPos As New Point3D(0, 0, 0)

        ' Binary search in CutSegmentLineMap
        If _CutSegments.Count > 0 AndAlso _CutSegmentLineMap.Count > 0 Then
            Dim lo As Integer = 0
            Dim hi As Integer = _CutSegmentLineMap.Count - 1
            Dim bestIdx As Integer = -1
            While lo <= hi
                Dim mid As Integer = (lo + hi) \ 2
                ' On a match the search records mid and keeps looking right, so equal entries from
                ' one arc resolve to the last one.
                If _CutSegmentLineMap(mid) <= lineIndex Then
                    bestIdx = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While
            If bestIdx >= 0 AndAlso _CutSegmentLineMap(bestIdx) > bestLine Then
                bestLine = _CutSegmentLineMap(bestIdx)
                bestPos = _CutSegments(bestIdx).P2
            End If
        End If

        ' Binary search in RapidSegmentLineMap
        If _RapidSegments.Count > 0 AndAlso _RapidSegmentLineMap.Count > 0 Then
            Dim lo As Integer = 0
            Dim hi As Integer = _RapidSegmentLineMap.Count - 1
            Dim bestIdx As Integer = -1
            While lo <= hi
                Dim mid As Integer = (lo + hi) \ 2
                If _RapidSegmentLineMap(mid) <= lineIndex Then
                    bestIdx = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While
            If bestIdx >= 0 AndAlso _RapidSegmentLineMap(bestIdx) > bestLine Then
                bestLine = _RapidSegmentLineMap(bestIdx)
                bestPos = _RapidSegments(bestIdx).P2
            End If
        End If

        Return bestPos
    End Function

    ''' <summary>
    ''' Returns the active tool number at the given G-code line index.
    ''' </summary>
    Public Function GetToolAtLine(ByVal lineIndex As Integer) As Integer
        If _ToolChangeMap.Count = 0 Then Return 0
        Dim lo As Integer = 0
        Dim hi As Integer = _ToolChangeMap.Count - 1
        Dim result As Integer = _ToolChangeMap(0).Value
        While lo <= hi
            Dim mid As Integer = (lo + hi) \ 2
            If _ToolChangeMap(mid).Key <= lineIndex Then
                result = _ToolChangeMap(mid).Value
                lo = mid + 1
            Else
                hi = mid - 1
            End If
        End While
        Return result
    End Function

End Class
