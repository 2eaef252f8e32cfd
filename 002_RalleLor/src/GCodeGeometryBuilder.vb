' Converts a list of G-code text lines into 3D line segments for a tool-path preview. Rapid and
' cut segments go into separate lists, and each list has a parallel list holding the source line
' index of every segment. Build must run first. It resets all state, reads job-type and stock
' notes from comments, then walks the lines while tracking modal position, units, distance mode,
' motion, tool, S and F, emitting straight moves through AddSegment and arcs through
' BuildArcSegments. After the walk it accumulates per-line time estimates, finalises bounds and
' tool lists, and merges collinear cuts in very large files. The lookup and colour methods only
' read what Build left behind, and the searches rely on each line map being in non-decreasing
' order.
Imports System.Globalization
Imports System.Windows.Media.Media3D
Imports System.Runtime.InteropServices

''' <summary>
''' Parses G-code lines and produces 3D line segments for tool paths.
''' Handles G0 rapids, G1 linear cuts, G2/G3 arcs, G20/G21 units,
''' G90/G91 positioning, tool changes (T), spindle speed / laser power (S) and feed (F).
''' </summary>
Public Class GCodeGeometryBuilder

    ''' <summary>
    ''' One straight piece of emitted path, so an arc becomes many of these. When emitted, ZDepth
    ''' equals P2.Z. After decimation, a merged segment keeps the ZDepth, S value and feed of its
    ''' first piece.
    ''' </summary>
    Public Structure LineSegment3D
        Public P1 As Point3D
        Public P2 As Point3D
        Public IsRapid As Boolean
        Public ZDepth As Double
        Public ToolNumber As Integer
        Public SValue As Double ' spindle speed for laser power / router speed
        ''' <summary>
        ''' Build increments this for every comment line met once any cut exists, so decimation
        ''' never merges pieces across such a comment.
        ''' </summary>
        Public OpIndex As Integer ' operation grouping
        ''' <summary>
        ''' For example, F10 while G20 is active is stored as 254.
        ''' </summary>
        Public FeedRate As Double ' F value at time of segment (mm/min after unit scaling)
    End Structure

    ' Works with G-code lines that begin with a line number and space
    Public Shared Function StripLineNumber(ByVal s As String) As String
        ' Null comes back as an empty string, and an empty string is returned unchanged.
        If String.IsNullOrEmpty(s) Then Return If(s, "")
        ' The pattern removes leading spaces, an N or n, its digits and any spaces that follow, so
        ' "  N120 G1 X5" becomes "G1 X5". An N with no digits after it is left in place.
        Dim m As Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(s, "^\s*[Nn]\d+\s*")
        If m.Success Then
            Return s.Substring(m.Length)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Each segment list pairs index for index with its line map. AddSegment appends to both
    ''' together, and DecimateCutSegments replaces both cut lists at once, so their counts match
    ''' after Build.
    ''' </summary>
    Public ReadOnly Property RapidSegments As List(Of LineSegment3D)
    Public Property CutSegments As List(Of LineSegment3D)
    ''' <summary>
    ''' Set only at the end of Build from every endpoint and arc point, rapids included. When no
    ''' motion point was recorded, the bounds are (0,0,0) to (100,100,10).
    ''' </summary>
    Public ReadOnly Property BoundsMin As Point3D
    Public ReadOnly Property BoundsMax As Point3D
    ''' <summary>
    ''' Taken from cut segments only, so rapid heights are not counted. Both are 0 when there are no
    ''' cuts.
    ''' </summary>
    Public ReadOnly Property MinZ As Double
    Public ReadOnly Property MaxZ As Double
    Public ReadOnly Property LineCount As Integer
    Public Property CutSegmentLineMap As List(Of Integer)
    Public ReadOnly Property RapidSegmentLineMap As List(Of Integer)
    ''' <summary>
    ''' Holds the same list object that was passed to Build, not a copy.
    ''' </summary>
    Public ReadOnly Property SourceLines As List(Of String)

    ' S-value range for laser power mapping
    Public ReadOnly Property MinS As Double
    ''' <summary>
    ''' Only S values above zero on cut segments widen this range. Both MinS and MaxS end as 0 when
    ''' there are none.
    ''' </summary>
    Public ReadOnly Property MaxS As Double
    ' Detected tool numbers in the file
    Public ReadOnly Property ToolNumbers As New List(Of Integer)()
    ' Line index where each tool number first appears (for jump navigation)
    Public ReadOnly Property ToolChangeMap As New List(Of KeyValuePair(Of Integer, Integer)) ' (lineIndex, toolNumber)

    ' Job type auto-detection
    Public ReadOnly Property IsLaserJob As Boolean
        Get

            ' More than one tool means a router with tool changes — never a laser
            If _ToolNumbers.Count > 1 Then Return False

            ' No S values means no laser power
            If _MaxS <= 0 Then Return False
            ' S values vary (laser power modulation) = laser
            If _MinS <> _MaxS Then Return True
            ' Otherwise Z must vary minimally
            Dim zRange = _MaxZ - _MinZ
            ' The checks run in order: more than one tool gives false, no positive S gives false,
            ' and varying S gives true. Otherwise Z range decides. With one tool, S fixed at 1000
            ' and cut Z from -0.2 to 0.5, the range is 0.7 and the result is true. With Z from -3
            ' to 0 it is false.
            Return zRange < 1.0 ' Less than 1mm Z variation = 2D laser/plasma pattern work
        End Get
    End Property

    ''' <summary>
    ''' Filled only by the header scan of the first 50 lines. Any value other than Unknown overrides
    ''' geometry-based detection in DetectedJobType.
    ''' </summary>
    Private _HeaderJobType As JobType = JobType.Unknown
    Public ReadOnly Property HeaderJobType As JobType
        Get
            Return _HeaderJobType
        End Get
    End Property
    ''' <summary>
    ''' Taken from the first comment matching "ZREF:" followed by BED or STOCK and then T with a
    ''' number. For example, "(ZREF: BED T3.2)" sets declared, bed = True and thickness 3.2, and
    ''' later ZREF comments are ignored.
    ''' </summary>
    Private _ZRefDeclared As Boolean = False
    Public ReadOnly Property ZRefDeclared As Boolean
        Get
            Return _ZRefDeclared
        End Get
    End Property

    Private _ZRefBed As Boolean = False
    Public ReadOnly Property ZRefBed As Boolean
        Get
            Return _ZRefBed
        End Get
    End Property

    Private _ZRefThickness As Double = 0.0
    Public ReadOnly Property ZRefThickness As Double
        Get
            Return _ZRefThickness
        End Get
    End Property

    ''' <summary>
    ''' Parsed from a comment of the form STOCK: W.. H.. T.. X0=.. Y0=.. with an optional START=.
    ''' StockDeclared becomes true only when width and height are both above zero. Until then, later
    ''' STOCK: comments are still matched and overwrite these values.
    ''' </summary>
    Private _StockDeclared As Boolean = False
    Public ReadOnly Property StockDeclared As Boolean
        Get
            Return _StockDeclared
        End Get
    End Property

    Private _StockWidth As Double = 0.0
    Public ReadOnly Property StockWidth As Double
        Get
            Return _StockWidth
        End Get
    End Property

    Private _StockHeight As Double = 0.0
    Public ReadOnly Property StockHeight As Double
        Get
            Return _StockHeight
        End Get
    End Property

    Private _StockThickness As Double = 0.0
    Public ReadOnly Property StockThickness As Double
        Get
            Return _StockThickness
        End Get
    End Property

    Private _StockOriginX As Double = 0.0
    Public ReadOnly Property StockOriginX As Double
        Get
            Return _StockOriginX
        End Get
    End Property

    Private _StockOriginY As Double = 0.0
    Public ReadOnly Property StockOriginY As Double
        Get
            Return _StockOriginY
        End Get
    End Property

    ''' <summary>
    ''' Text after START= up to a closing parenthesis or the end of the line, trimmed. It keeps its
    ''' original letter case because that regex runs on the unmodified source line.
    ''' </summary>
    Private _StockStartName As String = ""
    Public ReadOnly Property StockStartName As String
        Get
            Return _StockStartName
        End Get
    End Property

    ''' <summary>
    ''' Each Build call replaces this value. An arc is cut into ceil(arc length / this value)
    ''' pieces, with at least 4.
    ''' </summary>
    Private _arcSegmentLength As Double = 1.0  ' length per segment for arc approximation

    ' Auto-detected job type (combines header + geometry detection)
    Public ReadOnly Property DetectedJobType As JobType
        Get
            ' For example, one tool, constant S and a Z range of exactly 1.0 fails the laser test,
            ' which needs less than 1, and the router test, which needs more than 1, so the result
            ' is Unknown.
            If _HeaderJobType <> JobType.Unknown Then Return _HeaderJobType
            If IsLaserJob Then Return JobType.Laser
            Dim zRange = _MaxZ - _MinZ
            If zRange > 1.0 Then Return JobType.Router
            Return JobType.Unknown
        End Get
    End Property


    ''' <summary>
    ''' Set from the unit scale active at the first move that changes position or carries an arc
    ''' centre. If no such move exists, it is set from whether any G20 appeared.
    ''' </summary>
    Private _DetectedImperial As Boolean

    Public ReadOnly Property DetectedImperial As Boolean
        Get
            Return _DetectedImperial
        End Get
    End Property


    ' Tracks whether the file explicitly declares units via G20 or G21.
    ' When this is False after parsing, the caller must NOT override the
    ' user's current working units — it means the file carries no absolute
    ' size information and should be rendered using the user's preference.
    Private _UnitsDeclared As Boolean

    Public ReadOnly Property UnitsDeclared As Boolean
        Get
            Return _UnitsDeclared
        End Get
    End Property

    ''' <summary>
    ''' Build passes this to JobTimeEstimator, so changing it afterwards has no effect on the times
    ''' until Build runs again.
    ''' </summary>
    Private _TimeLimits As MotionLimits

    Public Property TimeLimits As MotionLimits
        Get
            Return _TimeLimits
        End Get
        Set(value As MotionLimits)
            _TimeLimits = value
        End Set
    End Property

    ''' <summary>
    ''' Equals the last element of the cumulative array, or 0 for an empty file.
    ''' </summary>
    Public ReadOnly Property TotalEstimatedSeconds As Double
        Get
            Return _TotalEstimatedSeconds
        End Get
    End Property

    ''' <summary>
    ''' Returns the builder's own array, not a copy.
    ''' </summary>
    Public ReadOnly Property CumulativeSeconds As Double()
        Get
            Return _CumulativeSeconds
        End Get
    End Property


    ''' <summary>
    ''' Returns the estimated elapsed time at the end of a line, with the index clamped. With cum =
    ''' {2, 5, 9}, index 1 gives 5, index 7 gives 9, and index -1 gives 0.
    ''' </summary>
    Public Function EstimatedSecondsAtLine(ByVal lineIndex As Integer) As Double
        Dim cum = _CumulativeSeconds
        If cum Is Nothing OrElse cum.Length = 0 OrElse lineIndex < 0 Then Return 0.0
        If lineIndex >= cum.Length Then Return cum(cum.Length - 1)
        Return cum(lineIndex)
    End Function

    Public Function LineStartSeconds(ByVal lineIndex As Integer) As Double
        Return EstimatedSecondsAtLine(lineIndex - 1)
    End Function

    Public Function LineDurationSeconds(ByVal lineIndex As Integer) As Double
        Return Math.Max(0.0,
                        EstimatedSecondsAtLine(lineIndex) _
                        - LineStartSeconds(lineIndex))
    End Function

    ''' <summary>
    ''' A lower-bound search that finds the first line whose cumulative end time is at least the
    ''' given seconds. With cum = {2, 5, 9}: 5 gives 1, 5.1 gives 2, 0 or less gives 0, and 9 or
    ''' more gives 2. A run of zero-duration lines resolves to its first line.
    ''' </summary>
    Public Function LineAtSeconds(ByVal seconds As Double) As Integer
        Dim cum = _CumulativeSeconds
        If cum Is Nothing OrElse cum.Length = 0 OrElse seconds <= 0 Then Return 0
        If seconds >= cum(cum.Length - 1) Then Return cum.Length - 1

        Dim lo = 0, hi = cum.Length - 1
        While lo < hi
            Dim mid = (lo + hi) \ 2
            If cum(mid) < seconds Then lo = mid + 1 Else hi = mid
        End While
        Return lo
    End Function

    ' Interpolated XYZ position at (lineIndex, 0..1 fraction of current G-code line).
    ' Reverse-indexes previously-added cut/rapid segments by _CutSegmentLineMap
    ' and walks forward to find the range emitted by `lineIndex`. Sums arc-
    ' subdivided segment lengths across that range and interpolates the
    ' target XYZ at `fraction * totalLineLength`. `found` reports whether any
    ' segments existed for this line (comments, setup lines and M-codes have none).
    Public Function GetInterpolatedPositionAtLine(ByVal lineIndex As Integer,
                                                   ByVal fraction As Double,
                                                   ByRef found As Boolean) As Point3D
        ' found stays False unless a segment range exists for the line. A fraction outside 0..1 is
        ' clamped first.
        found = False
        If fraction < 0.0 Then fraction = 0.0
        If fraction > 1.0 Then fraction = 1.0

        Dim segs As List(Of LineSegment3D) = Nothing
        Dim lineMap As List(Of Integer) = Nothing
        Dim firstIdx As Integer = -1

        ' Prefer cut segments; fall back to rapids.
        firstIdx = FirstSegmentOfLine(_CutSegmentLineMap, lineIndex)
        ' Cut segments are searched first, and the rapid list is used only when the line has no
        ' cut segments.
        If firstIdx >= 0 Then
            segs = _CutSegments
            lineMap = _CutSegmentLineMap
        Else
            firstIdx = FirstSegmentOfLine(_RapidSegmentLineMap, lineIndex)
            If firstIdx >= 0 Then
                segs = _RapidSegments
                lineMap = _RapidSegmentLineMap
            End If
        End If

        ' When the line emitted nothing, the result is the origin with found = False, so callers
        ' must check found before using the point.
        If segs Is Nothing Then
            Return New Point3D(0, 0, 0)
        End If

        ' Sum segment lengths across the range for this line.
        Dim totalLen As Double = 0.0
        Dim i As Integer = firstIdx
        ' A line's segments are contiguous because Build appends each line's pieces one after
        ' another. This loop stops at the first index mapped to a different line.
        While i < segs.Count AndAlso lineMap(i) = lineIndex
            totalLen += SegLength(segs(i))
            i += 1
        End While
        Dim endIdx As Integer = i - 1
        found = True

        If totalLen <= 0.000001 Then
            ' Zero-length range (pierce dwell, duplicate coord re-emit): pin
            ' marker at the segment end so the overlay doesn't jump to origin.
            Return segs(endIdx).P2
        End If

        ' Example: two pieces of length 3 and 4 with fraction 0.5 give target 3.5. The first piece
        ' is passed (running 3), and on the second lerp = 0.5 / 4 = 0.125, an eighth of the way
        ' along it.
        Dim target As Double = totalLen * fraction
        Dim running As Double = 0.0
        For j As Integer = firstIdx To endIdx
            Dim segLen = SegLength(segs(j))
            ' The j = endIdx test catches the case where rounding leaves the target slightly
            ' beyond the summed length, so the last piece still returns a point.
            If running + segLen >= target OrElse j = endIdx Then
                Dim lerp As Double = If(segLen > 0.000001, (target - running) / segLen, 1.0)
                If lerp < 0.0 Then lerp = 0.0
                If lerp > 1.0 Then lerp = 1.0
                Dim p1 = segs(j).P1
                Dim p2 = segs(j).P2
                Return New Point3D(p1.X + (p2.X - p1.X) * lerp, _
                                   p1.Y + (p2.Y - p1.Y) * lerp, _
                                   p1.Z + (p2.Z - p1.Z) * lerp)
            End If
            running += segLen
        Next
        Return segs(endIdx).P2
    End Function

    ' Binary search for first index `i` in `map` where `map(i) = lineIndex`.
    ' Returns -1 if not present. Monotonically non-decreasing maps are assumed.
    Private Shared Function FirstSegmentOfLine(ByVal map As List(Of Integer), ByVal lineIndex As Integer) As Integer
        If map Is Nothing OrElse map.Count = 0 Then Return -1
        Dim lo = 0, hi = map.Count - 1, result = -1
        While lo <= hi
            Dim mid = (lo + hi) \ 2
            Dim v = map(mid)
            If v >= lineIndex Then
                If v = lineIndex Then result = mid
                hi = mid - 1
            Else
                lo = mid + 1
            End If
        End While
        Return result
    End Function

    ' 3D length of a LineSegment3D (P1 -> P2).
    Private Shared Function SegLength(ByVal s As LineSegment3D) As Double
        Dim dx = s.P2.X - s.P1.X
        Dim dy = s.P2.Y - s.P1.Y
        Dim dz = s.P2.Z - s.P1.Z
        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    ''' <summary>
    ''' The Z and S extremes start as opposite sentinels so that the first real value replaces both.
    ''' Build resets them the same way on every call.
    ''' </summary>
    Public Sub New()
        _RapidSegments = New List(Of LineSegment3D)()
        _CutSegments = New List(Of LineSegment3D)()
        _CutSegmentLineMap = New List(Of Integer)()
        _RapidSegmentLineMap = New List(Of Integer)()
        _MinZ = Double.MaxValue
        _MaxZ = Double.MinValue
        _MinS = Double.MaxValue
        _MaxS = Double.MinValue
    End Sub

    ' Per-G-code-line cumulative time estimate (units in seconds).
    Private _CumulativeSeconds() As Double
    Private _TotalEstimatedSeconds As Double


    ''' <summary>
    ''' Discards all earlier results and rebuilds every list, range, map and estimate from
    ''' gcodeLines. The lookup methods return values for the most recent call only.
    ''' </summary>
    Public Sub Build(ByVal gcodeLines As List(Of String),
                     Optional ByVal arcSegmentLength As Double = 1.0)
        ' Initialize segment flow based on arcSegmentLength
        Me._arcSegmentLength = arcSegmentLength

        _SourceLines = gcodeLines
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
        _HeaderJobType = JobType.Unknown
        _TotalEstimatedSeconds = 0.0
        ' ZREF and stock notes come from this file alone.
        _ZRefDeclared = False : _ZRefBed = False : _ZRefThickness = 0.0
        _StockDeclared = False : _StockWidth = 0.0 : _StockHeight = 0.0 : _StockThickness = 0.0
        _StockOriginX = 0.0 : _StockOriginY = 0.0 : _StockStartName = ""
        ' Sized to one entry per input line. An empty input gives a zero-length array, because a
        ' VB upper bound of -1 declares no elements.
        Dim cum(gcodeLines.Count - 1) As Double

        ' Scan first 50 lines for header comment job type declaration (e.g., "(Laser Cut Job - GLASS)")
        For i = 0 To Math.Min(50, gcodeLines.Count) - 1
            Dim rawLine = gcodeLines(i)
            If String.IsNullOrWhiteSpace(rawLine) Then Continue For
            Dim line = StripLineNumber(rawLine.Trim())
            ' Only whole comment lines count. The first line with a keyword wins, and within a
            ' line pen/knife is tested before plasma, laser and router, so "(LASER ROUTER)" gives
            ' Laser. The word-boundary test keeps "(OPEN PATH)" from counting as PEN.
            If line.StartsWith("(") OrElse line.StartsWith(";") OrElse line.StartsWith("%") Then
                Dim upper = line.ToUpperInvariant()
                If System.Text.RegularExpressions.Regex.IsMatch(upper, "\bPEN\b") OrElse upper.Contains("KNIFE") OrElse upper.Contains("DRAG KNIFE") Then
                    _HeaderJobType = JobType.PenKnife : Exit For
                ElseIf upper.Contains("PLASMA") OrElse upper.Contains("THC") Then
                    _HeaderJobType = JobType.Plasma : Exit For
                ElseIf upper.Contains("LASER") OrElse upper.Contains("LIGHTBURN") OrElse upper.Contains("GRBLLASER") Then
                    _HeaderJobType = JobType.Laser : Exit For
                ElseIf upper.Contains("ROUTER") OrElse upper.Contains("SPINDLE") OrElse upper.Contains("ENDMILL") OrElse upper.Contains("END MILL") Then
                    _HeaderJobType = JobType.Router : Exit For
                End If
            End If
        Next
        ' Modal machine state carried from line to line. Coordinates are in millimetres after
        ' scaling, and the tool starts at the origin in absolute mode with no motion mode.
        Dim currentX As Double = 0.0
        Dim currentY As Double = 0.0
        Dim currentZ As Double = 0.0
        Dim targetX As Double = 0.0
        Dim targetY As Double = 0.0
        Dim targetZ As Double = 0.0
        Dim absoluteMode = True ' G90 by default
        Dim currentMotion As String = ""
        Dim currentTool = 0
        Dim currentS As Double = 0.0
        Dim currentF As Double = 0.0 ' feed rate (mm/min after unit scaling)
        Dim currentOp As Integer = 0 ' operation index, advanced by comment lines after cuts
        ' Becomes true at the first motion line that moves or carries an arc centre, and fixes
        ' DetectedImperial at that moment.
        Dim positionSeen As Boolean = False
        Dim unitScale As Double = 1.0 ' 1 = mm (default/G21), 25.4 = inches (G20)
        Dim imperialSeen As Boolean = False
        _DetectedImperial = False
        _UnitsDeclared = False

        ' Local bounds include rapid endpoints and arc points, unlike _MinZ and _MaxZ, which only
        ' see cuts. They become BoundsMin and BoundsMax after the loop.
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim minZ As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue
        Dim maxZ As Double = Double.MinValue

        _LineCount = gcodeLines.Count

        For lineIdx = 0 To gcodeLines.Count - 1
            ' The line is upper-cased so that letter codes and keywords compare in one case. The
            ' STOCK regex reads the original line instead.
            Dim rawLine = gcodeLines(lineIdx).Trim().ToUpper()
            If String.IsNullOrWhiteSpace(rawLine) Then Continue For

            Dim line = StripLineNumber(rawLine)

            ' Only lines that start with a comment marker take this branch. A code line with a
            ' trailing ";" or "(" comment goes to the token branch, and SplitTokens removes the
            ' comment there.
            If line.StartsWith("(") OrElse line.StartsWith(";") OrElse line.StartsWith("%") Then
                ' Get Z reference bed/thickness and stock size from the G-code comment preamble

                If Not _ZRefDeclared AndAlso rawLine.Contains("ZREF") Then
                    Dim zrefMatch = System.Text.RegularExpressions.Regex.Match(rawLine,
                    "ZREF:\s*(BED|STOCK)\s*T(-?\d+(?:\.\d+)?)")
                    If zrefMatch.Success Then
                        _ZRefDeclared = True
                        _ZRefBed = (zrefMatch.Groups(1).Value = "BED")
                        Double.TryParse(zrefMatch.Groups(2).Value,
                                  System.Globalization.NumberStyles.Float,
                                  System.Globalization.CultureInfo.InvariantCulture,
                                  _ZRefThickness)
                    End If
                End If

                If Not _StockDeclared AndAlso rawLine.Contains("STOCK:") Then
                    Dim m = System.Text.RegularExpressions.Regex.Match(gcodeLines(lineIdx),
                        "STOCK:\s*W(-?\d+(?:\.\d+)?)\s+H(-?\d+(?:\.\d+)?)\s+T(-?\d+(?:\.\d+)?)\s+X0=(-?\d+(?:\.\d+)?)\s+Y0=(-?\d+(?:\.\d+)?)(?:\s+START=([^)\r\n]*))?",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If m.Success Then
                        Dim inv = System.Globalization.CultureInfo.InvariantCulture
                        Double.TryParse(m.Groups(1).Value, System.Globalization.NumberStyles.Float, inv, _StockWidth)
                        Double.TryParse(m.Groups(2).Value, System.Globalization.NumberStyles.Float, inv, _StockHeight)
                        Double.TryParse(m.Groups(3).Value, System.Globalization.NumberStyles.Float, inv, _StockThickness)
                        Double.TryParse(m.Groups(4).Value, System.Globalization.NumberStyles.Float, inv, _StockOriginX)
                        Double.TryParse(m.Groups(5).Value, System.Globalization.NumberStyles.Float, inv, _StockOriginY)
                        _StockStartName = m.Groups(6).Value.Trim()
                        _StockDeclared = (_StockWidth > 0 AndAlso _StockHeight > 0)
                    End If
                End If

                ' Comment lines after cuts start a new operation group
                If _CutSegments.Count > 0 Then
                    ' For example, cuts, then "(Pocket 2)", then more cuts puts the second group
                    ' in operation 1. Two comment lines in a row advance the counter by 2.
                    currentOp += 1
                End If
            Else
                Dim tokens = SplitTokens(rawLine)
                If tokens.Length = 0 Then Continue For

                Dim newMotion As String = ""
                Dim i = 0.0
                Dim j = 0.0
                Dim r = Double.NaN
                Dim haveI = False
                Dim haveJ = False
                Dim haveR = False
                Dim haveX = False
                Dim haveY = False
                Dim haveZ = False
                Dim hasG92 = False
                Dim hasG53 = False   ' G53 - machine coordinates: no segment
                Dim hasG28G30 = False
                Dim hasG43 = False   ' G43 - tool length offset: no segment
                Dim tempTargetX = 0.0
                Dim tempTargetY = 0.0
                Dim tempTargetZ = 0.0
                Dim hasG10 = False
                Dim lWord = -1

                ' Targets start at the current position, so axes not named on the line stay put
                ' and relative words add to the current value.
                targetX = currentX
                targetY = currentY
                targetZ = currentZ

                For Each token In tokens
                    ' Integer parsing with NumberStyles.None accepts "G01" as 1 but rejects
                    ' "G38.2", which falls through to the decimal branch.
                    If token.StartsWith("G") AndAlso token.Length >= 2 Then
                        Dim code = token.Substring(1)
                        Dim gValue = -1
                        If Integer.TryParse(code, Globalization.NumberStyles.None, CultureInfo.InvariantCulture, gValue) Then
                            Select Case gValue
                                Case 0
                                    newMotion = "G0"
                                Case 1
                                    newMotion = "G1"
                                Case 2
                                    newMotion = "G2"
                                Case 3
                                    newMotion = "G3"
                                Case 10
                                    hasG10 = True
                                Case 20
                                    ' Words are processed left to right, so "G20 X1" scales X to
                                    ' 25.4 while "X1 G20" leaves X at 1. The new scale also holds
                                    ' for all later lines until G21.
                                    unitScale = 25.4
                                    imperialSeen = True
                                    _UnitsDeclared = True
                                Case 21
                                    unitScale = 1.0
                                    _UnitsDeclared = True
                                Case 28, 30
                                    hasG28G30 = True
                                Case 53
                                    hasG53 = True
                                Case 90
                                    absoluteMode = True
                                Case 91
                                    absoluteMode = False
                                Case 92
                                    hasG92 = True
                            End Select
                        Else
                            ' Decimal codes are matched by range: 38.x selects probing motion, and
                            ' 43.x marks a tool length offset line.
                            Dim gFloat = -1.0
                            If Double.TryParse(code, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, gFloat) Then
                                If gFloat >= 38.0 AndAlso gFloat < 39.0 Then
                                    newMotion = "G38"
                                End If
                                If gFloat >= 43.0 AndAlso gFloat < 44.0 Then hasG43 = True
                            End If
                        End If
                    ElseIf token.StartsWith("X") AndAlso token.Length > 1 Then
                        Dim value As Double
                        ' In G91 mode the value adds to the target: with current X at 10, "X-2.5"
                        ' gives 7.5. tempTargetX keeps the scaled value alone for G92 and G10 L20,
                        ' which set the position directly.
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            value *= unitScale
                            tempTargetX = value
                            If absoluteMode Then
                                targetX = value
                            Else
                                targetX += value
                            End If
                            haveX = True
                        End If
                    ElseIf token.StartsWith("Y") AndAlso token.Length > 1 Then
                        Dim value As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            value *= unitScale
                            tempTargetY = value
                            If absoluteMode Then
                                targetY = value
                            Else
                                targetY += value
                            End If
                            haveY = True
                        End If
                    ElseIf token.StartsWith("Z") AndAlso token.Length > 1 Then
                        Dim value As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            value *= unitScale
                            tempTargetZ = value
                            If absoluteMode Then
                                targetZ = value
                            Else
                                targetZ += value
                            End If
                            haveZ = True
                        End If
                    ElseIf token.StartsWith("I") AndAlso token.Length > 1 Then
                        Dim value As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            i = value * unitScale
                            haveI = True
                        End If
                    ElseIf token.StartsWith("J") AndAlso token.Length > 1 Then
                        Dim value As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            j = value * unitScale
                            haveJ = True
                        End If
                    ElseIf token.StartsWith("R") AndAlso token.Length > 1 Then
                        Dim value As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, value) Then
                            r = value * unitScale
                            haveR = True
                        End If
                    ElseIf token.StartsWith("T") AndAlso token.Length > 1 Then
                        ' Every T word adds an entry to ToolChangeMap, even when it repeats the
                        ' current tool, while ToolNumbers stays unique in first-seen order.
                        Dim value As Integer
                        If Integer.TryParse(token.Substring(1), Globalization.NumberStyles.None,
                            CultureInfo.InvariantCulture, value) Then
                            currentTool = value
                            If Not _ToolNumbers.Contains(value) Then _ToolNumbers.Add(value)
                            _ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(lineIdx, value))
                        End If
                    ElseIf token.StartsWith("S") AndAlso token.Length > 1 Then
                        ' Parse spindle speed for laser power
                        Dim sVal As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, sVal) Then
                            ' S is stored as written, with no unit scaling, and is attached to
                            ' every segment that follows.
                            currentS = sVal
                        End If
                    ElseIf token.StartsWith("F") AndAlso token.Length > 1 Then
                        ' Parse feed rate, scale to mm/min by unit scale
                        Dim fVal As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, fVal) Then
                            currentF = fVal * unitScale
                        End If
                    ElseIf token.StartsWith("P") AndAlso token.Length > 1 Then
                        ' P value is parsed but not used, as we are just tracking motion
                        Dim pVal As Double
                        If Double.TryParse(token.Substring(1), Globalization.NumberStyles.Any,
                            CultureInfo.InvariantCulture, pVal) Then
                        End If
                    ElseIf token.StartsWith("L") AndAlso token.Length > 1 Then
                        ' lWord stays -1 without an L word. An L word that fails to
                        ' parse sets it to 0.
                        Integer.TryParse(token.Substring(1),
                            Globalization.NumberStyles.Integer,
                            CultureInfo.InvariantCulture, lWord)
                    End If
                Next

                ' Motion is modal, so a bare "X5" after a G1 line is still a cut.
                If newMotion <> "" Then
                    currentMotion = newMotion
                End If

                ' G92 and G10 L20 redefine the current position for the named axes without drawing
                ' anything. At X 37, "G92 X0" sets current X to 0, and later moves are measured
                ' from there.
                If hasG92 OrElse (hasG10 AndAlso lWord = 20) Then
                    If haveX Then currentX = tempTargetX
                    If haveY Then currentY = tempTargetY
                    If haveZ Then currentZ = tempTargetZ
                ElseIf Not hasG10 AndAlso Not hasG43 AndAlso Not hasG53 Then
                    If hasG28G30 Then
                        ' G28/G30: rapid to the given intermediate position
                        If targetX <> currentX OrElse targetY <> currentY OrElse targetZ <> currentZ Then
                            AddSegment(New Point3D(currentX, currentY, currentZ),
                                       New Point3D(targetX, targetY, targetZ),
                                       True, targetZ, lineIdx, currentTool, currentS, currentF, currentOp)
                            UpdateBounds(targetX, targetY, targetZ, minX, minY, minZ, maxX, maxY, maxZ)
                        End If
                        currentX = targetX
                        currentY = targetY
                        currentZ = targetZ
                    ElseIf currentMotion = "G38" Then
                        ' G38: probing move, drawn as a rapid
                        If targetX <> currentX OrElse targetY <> currentY OrElse targetZ <> currentZ Then
                            Dim probeX = targetX
                            Dim probeY = targetY
                            Dim probeZ = targetZ
                            ' A Z-only probe moving down from above zero is drawn only as far as Z
                            ' 0. From Z 5, "G38.2 Z-20" ends at Z 0 and leaves current Z at 0.
                            ' Probe moves do not update the bounds.
                            If Not haveX AndAlso Not haveY AndAlso probeZ < currentZ AndAlso currentZ > 0 Then
                                probeZ = Math.Max(probeZ, 0.0)
                            End If
                            AddSegment(New Point3D(currentX, currentY, currentZ),
                                       New Point3D(probeX, probeY, probeZ),
                                       True, probeZ, lineIdx, currentTool, currentS, currentF, currentOp)
                            currentX = probeX
                            currentY = probeY
                            currentZ = probeZ
                        End If
                    ElseIf currentMotion = "" Then
                        currentX = targetX
                        currentY = targetY
                        currentZ = targetZ
                    Else
                        Dim moveSeen = (targetX <> currentX OrElse targetY <> currentY OrElse
                            targetZ <> currentZ)

                        ' An arc with I, J or R counts as positioned even when its end equals its
                        ' start, as with a full circle.
                        If Not positionSeen AndAlso (moveSeen OrElse
                            ((currentMotion = "G2" OrElse currentMotion = "G3") AndAlso
                            (haveI OrElse haveJ OrElse haveR))) Then
                            positionSeen = True
                            ' The first positioned move decides imperial detection from the active unit scale.
                            _DetectedImperial = (unitScale > 1.0)
                        End If
                        Select Case currentMotion
                            Case "G0"
                                ' G0 and G1 lines with no coordinate change, such as "G1 F500",
                                ' emit nothing but still update S, F and tool state.
                                If moveSeen Then
                                    AddSegment(New Point3D(currentX, currentY, currentZ),
                                           New Point3D(targetX, targetY, targetZ),
                                           True, targetZ, lineIdx, currentTool, currentS, currentF, currentOp)
                                End If
                            Case "G1"
                                If moveSeen Then
                                    AddSegment(New Point3D(currentX, currentY, currentZ),
                                           New Point3D(targetX, targetY, targetZ),
                                           False, targetZ, lineIdx, currentTool, currentS, currentF, currentOp)
                                End If
                            Case "G2", "G3"
                                ' Arc segment
                                BuildArcSegments(currentX, currentY, currentZ,
                                        targetX, targetY, targetZ, i, j, r,
                                        haveI, haveJ, haveR, currentMotion = "G2",
                                        lineIdx, currentTool, currentS, currentF,
                                        minX, minY, minZ, maxX, maxY, maxZ, currentOp)
                        End Select
                        ' Update bounds tracking
                        UpdateBounds(targetX, targetY, targetZ, minX, minY, minZ, maxX, maxY, maxZ)

                        currentX = targetX
                        currentY = targetY
                        currentZ = targetZ
                    End If
                End If
            End If
        Next

        ' Build cumulative time array once all segments are in place
        Dim perLine() As Double = JobTimeEstimator.EstimateLineSeconds(gcodeLines, TimeLimits)
        Dim running As Double = 0.0
        For idx = 0 To cum.Length - 1
            ' Per-line estimates come from the raw lines, not the segments. If the returned array
            ' is shorter than the input, the remaining lines add 0, so {1, 2} for three lines
            ' gives cum {1, 3, 3}.
            If idx < perLine.Length Then running += perLine(idx)
            cum(idx) = running
        Next
        _CumulativeSeconds = cum
        _TotalEstimatedSeconds = If(cum.Length > 0, cum(cum.Length - 1), 0.0)

        If Not positionSeen Then
            ' No positional coordinates appeared in geometry;
            ' fall back to whether G20 was declared.
            _DetectedImperial = imperialSeen
        End If

        ' minX keeps its sentinel only when UpdateBounds never ran, that is when no motion line
        ' was processed.
        If minX = Double.MaxValue Then
            _BoundsMin = New Point3D(0, 0, 0)
            _BoundsMax = New Point3D(100, 100, 10)
        Else
            _BoundsMin = New Point3D(minX, minY, minZ)
            _BoundsMax = New Point3D(maxX, maxY, maxZ)
        End If

        ' Replaces unused sentinels with 0 so that range checks and colour maps see a flat range.
        If _MinZ = Double.MaxValue Then _MinZ = 0
        If _MaxZ = Double.MinValue Then _MaxZ = 0
        If _MinS = Double.MaxValue Then _MinS = 0
        If _MaxS = Double.MinValue Then _MaxS = 0
        ' If no explicit tool numbers found (no T commands), default to tool 0
        If _ToolNumbers.Count = 0 Then
            ' Motion without any T word is treated as tool 0. A file without motion keeps an empty
            ' tool list.
            If _CutSegments.Count > 0 OrElse _RapidSegments.Count > 0 Then
                _ToolNumbers.Add(0)
            End If
        End If
        ' Motion before the first T word ran with tool 0. For example, moves followed by "T2" give
        ' ToolNumbers {0, 2}, which also makes IsLaserJob false.
        If _ToolNumbers.Count > 0 AndAlso Not _ToolNumbers.Contains(0) Then
            If (_CutSegments.Count > 0 AndAlso _CutSegments(0).ToolNumber = 0) OrElse
               (_RapidSegments.Count > 0 AndAlso _RapidSegments(0).ToolNumber = 0) Then
                _ToolNumbers.Insert(0, 0)
            End If
        End If
        ' Ensure there's always at least one entry in the tool change map
        If _ToolChangeMap.Count = 0 Then
            ' Guarantees a line-0 entry so that GetToolAtLine has a base entry.
            _ToolChangeMap.Add(New KeyValuePair(Of Integer, Integer)(0, If(_ToolNumbers.Count > 0, _ToolNumbers(0), 0)))
        End If

        ' Decimate collinear segments for large files to reduce render overhead
        If _CutSegments.Count > 100000 Then
            ' After merging, each merged cut maps to the line of its first piece, so lines whose
            ' pieces were absorbed no longer appear in CutSegmentLineMap.
            DecimateCutSegments()
        End If
    End Sub

    ''' <summary>Merge consecutive collinear segments into fewer longer segments.
    ''' Keeps the first P1 and the furthest P2 of each collinear run.
    ''' Uses a direction dot product threshold and length cap to avoid
    ''' merging across tight curves.</summary>
    Private Sub DecimateCutSegments()
        Dim segs = _CutSegments
        Dim lmap = _CutSegmentLineMap
        Dim newSegs As New List(Of LineSegment3D)(segs.Count \ 2)
        Dim newMap As New List(Of Integer)(segs.Count \ 2)
        Dim i As Integer = 0

        While i < segs.Count
            Dim s0 As LineSegment3D = segs(i)
            Dim l0 As Integer = lmap(i)
            Dim dx0 As Double = s0.P2.X - s0.P1.X
            Dim dy0 As Double = s0.P2.Y - s0.P1.Y
            Dim dz0 As Double = s0.P2.Z - s0.P1.Z
            Dim lenSq0 As Double = dx0 * dx0 + dy0 * dy0 + dz0 * dz0

            ' A run must start from a piece at least 0.01 long, since 0.0001 is the squared
            ' length. Shorter starting pieces are dropped and not copied.
            If lenSq0 < 0.0001 Then
                i += 1
                Continue While
            End If

            Dim endP As Point3D = s0.P2
            Dim len0 As Double = Math.Sqrt(lenSq0)
            Dim ux As Double = dx0 / len0, uy As Double = dy0 / len0, uz As Double = dz0 / len0
            Dim runLen As Double = len0

            Dim j As Integer = i + 1
            While j < segs.Count
                Dim s1 As LineSegment3D = segs(j)
                ' A run breaks on a change of tool, S or operation, or when the next piece does
                ' not start within 0.001 of the run's current end. Feed rate is not compared.
                If s1.ToolNumber <> s0.ToolNumber OrElse
                   s1.SValue <> s0.SValue OrElse
                   s1.OpIndex <> s0.OpIndex OrElse
                   Math.Abs(s1.P1.X - endP.X) > 0.001 OrElse
                   Math.Abs(s1.P1.Y - endP.Y) > 0.001 OrElse
                   Math.Abs(s1.P1.Z - endP.Z) > 0.001 Then
                    Exit While
                End If

                Dim dx1 As Double = s1.P2.X - s1.P1.X
                Dim dy1 As Double = s1.P2.Y - s1.P1.Y
                Dim dz1 As Double = s1.P2.Z - s1.P1.Z
                Dim len1 As Double = Math.Sqrt(dx1 * dx1 + dy1 * dy1 + dz1 * dz1)
                ' Very short pieces inside a run are skipped and absorbed into it without moving
                ' its end point.
                If len1 < 0.0001 Then
                    j += 1
                    Continue While
                End If

                ' The next piece is compared with the direction of the run's first piece, not the
                ' previous one. With a threshold of 0.9998, a gentle curve stops merging once it
                ' turns about 1.15 degrees from its starting direction, and a run never exceeds 50
                ' units.
                Dim dot As Double = (ux * dx1 + uy * dy1 + uz * dz1) / len1
                If dot < 0.9998 OrElse (runLen + len1) > 50.0 Then
                    Exit While
                End If

                endP = s1.P2
                runLen += len1
                j += 1
            End While

            Dim merged As LineSegment3D
            merged = New LineSegment3D()
            merged.P1 = s0.P1
            merged.P2 = endP
            ' Merged segments are always cuts and take depth, tool, S, operation and feed from the
            ' first piece, so a ramp keeps its starting Z depth.
            merged.IsRapid = False
            merged.ZDepth = s0.ZDepth
            merged.ToolNumber = s0.ToolNumber
            merged.SValue = s0.SValue
            merged.OpIndex = s0.OpIndex
            merged.FeedRate = s0.FeedRate
            newSegs.Add(merged)
            newMap.Add(l0)
            i = j
        End While

        _CutSegments = newSegs
        _CutSegmentLineMap = newMap
    End Sub

    Private Sub AddSegment(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal isRapid As Boolean,
                           ByVal zDepth As Double, ByVal lineIdx As Integer,
                           ByVal toolNum As Integer, ByVal sVal As Double, ByVal fVal As Double,
                           Optional ByVal opIndex As Integer = 0)
        ' The isRapid flag decides which list and line map receive the segment. Only cuts widen
        ' the Z range, and only cuts with S above zero widen the S range, so S0 cuts leave MinS
        ' untouched.
        Dim seg = New LineSegment3D With {
        .P1 = p1, .P2 = p2, .IsRapid = isRapid, .ZDepth = zDepth,
        .ToolNumber = toolNum, .SValue = sVal, .OpIndex = opIndex, .FeedRate = fVal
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

    Private Shared Function Dist3D(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                            ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
        Dim dx = x2 - x1, dy = y2 - y1, dz = z2 - z1
        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    ''' <summary>
    ''' Build arc segments for G2/G3 commands (tessellation)
    ''' </summary>
    Private Sub BuildArcSegments(
    ByVal startX As Double, ByVal startY As Double, ByVal startZ As Double,
    ByVal endX As Double, ByVal endY As Double, ByVal endZ As Double,
    ByVal iOff As Double, ByVal jOff As Double, ByVal rVal As Double,
    ByVal haveI As Boolean, ByVal haveJ As Boolean, ByVal haveR As Boolean,
    ByVal isCW As Boolean,
    ByVal lineIdx As Integer, ByVal toolNum As Integer, ByVal sVal As Double,
    ByVal fVal As Double,
    ByRef bMinX As Double, ByRef bMinY As Double, ByRef bMinZ As Double,
    ByRef bMaxX As Double, ByRef bMaxY As Double, ByRef bMaxZ As Double,
    Optional ByVal opIndex As Integer = 0,
    Optional ByRef pathLenOut As Double = 0.0
)

        ' Calculate arc center
        Dim cx As Double, cy As Double, radius As Double
        Dim arcCalcSuccess As Boolean = True

        ' The centre is the start point plus the I/J offset, and the radius is the offset length.
        ' The end point is not checked against this radius, so the last tessellated point lies on
        ' this circle at the end point's angle.
        If haveI OrElse haveJ Then
            cx = startX + iOff
            cy = startY + jOff
            radius = Math.Sqrt(iOff * iOff + jOff * jOff)
        ElseIf haveR Then
            ' R-format arc calculation
            Dim dx = endX - startX
            Dim dy = endY - startY
            ' Example: start (0,0), end (10,0) and R13 give a chord of 10 and h = sqrt(169 - 25) =
            ' 12 along the perpendicular (0,1). G3 puts the centre at (5,12) and G2 at (5,-12).
            Dim dd = Math.Sqrt(dx * dx + dy * dy)
            If dd <= 0 Then arcCalcSuccess = False

            Dim rr = Math.Abs(rVal) ' Always use positive radius
            ' A radius shorter than half the chord, beyond a 1e-6 tolerance, cannot reach both
            ' points, so the arc falls back to a straight line. A zero-length chord fails earlier.
            If arcCalcSuccess AndAlso rr < dd / 2.0 - 0.000001 Then
                arcCalcSuccess = False
            End If

            If arcCalcSuccess Then
                ' Midpoint of chord
                Dim mx = (startX + endX) / 2
                Dim my = (startY + endY) / 2
                ' Distance from chord midpoint to arc center
                Dim h = Math.Sqrt(Math.Max(0, rr * rr - (dd * dd) / 4.0))
                ' Unit perpendicular component (rotated 90° CCW from chord direction)
                Dim px = -dy / dd ' perpendicular x
                Dim py = dx / dd ' perpendicular y
                ' Choose direction: CW = negative h, CCW = positive h
                If isCW Then h = -h
                cx = mx + px * h
                cy = my + py * h
                radius = rr
            Else
                cx = 0.0 : cy = 0.0 : radius = 0.0
            End If
        Else
            ' No arc center specified
            arcCalcSuccess = False
            cx = 0.0 : cy = 0.0 : radius = 0.0
        End If

        ' Any arc that cannot be resolved becomes a single straight cut. If the start and end are
        ' also identical, nothing is drawn and pathLenOut stays unchanged.
        If Not arcCalcSuccess OrElse Double.IsNaN(radius) OrElse Double.IsInfinity(radius) OrElse radius <= 0.000001 Then
            ' Cannot draw arc, fall back to a straight line
            If startX <> endX OrElse startY <> endY OrElse startZ <> endZ Then
                AddSegment(New Point3D(startX, startY, startZ),
                        New Point3D(endX, endY, endZ),
                        False, endZ, lineIdx, toolNum, sVal, fVal, opIndex)
                pathLenOut = Dist3D(startX, startY, startZ, endX, endY, endZ)
                Return
            End If
        Else
            ' Calculate start & end angles
            Dim startAngle = Math.Atan2(startY - cy, startX - cx)
            Dim endAngle = Math.Atan2(endY - cy, endX - cx)

            ' Determine sweep angle, handling full circle detection
            Dim sweep = endAngle - startAngle

            ' Determine if this is a full circle
            Dim isFullCircle = Math.Abs(startX - endX) < 0.0001 AndAlso Math.Abs(startY - endY) < 0.0001 AndAlso
                               (haveI OrElse haveJ OrElse haveR)

            If isFullCircle Then
                ' Full circle: sweep = ±2π based on direction
                sweep = If(isCW, -2 * Math.PI, 2 * Math.PI)
            Else
                ' Force the sweep sign to match the arc direction
                If isCW Then
                    ' CW (G2): angles should decrease, so sweep should be negative
                    If sweep >= 0 Then sweep -= 2 * Math.PI
                Else
                    ' CCW (G3): angles should increase, so sweep should be positive
                    If sweep <= 0 Then sweep += 2 * Math.PI
                End If
            End If

            ' Subdivide arc
            Dim arcLen = Math.Abs(sweep * radius)
            ' With radius 10 and a quarter sweep, the arc length is about 15.7, giving 16 pieces
            ' at length 1. A 0.5-long arc still gets 4 pieces.
            Dim numSegments = Math.Max(4, CInt(Math.Ceiling(arcLen / _arcSegmentLength)))
            Dim dz = endZ - startZ
            pathLenOut = Math.Sqrt(arcLen * arcLen + dz * dz)
            Dim prev = New Point3D(startX, startY, startZ)
            For seg = 1 To numSegments
                Dim a = startAngle + sweep * (seg / numSegments)
                ' Calculate next segment endpoint
                Dim nx = cx + radius * Math.Cos(a)
                Dim ny = cy + radius * Math.Sin(a)
                ' Z moves linearly with the angle, so an arc with a Z change becomes a helix and
                ' every piece records its own end depth.
                Dim nz = startZ + (endZ - startZ) * (seg / numSegments)
                ' Create new segment from prev & nx/ny/nz point
                Dim nextPt = New Point3D(nx, ny, nz)
                AddSegment(prev, nextPt, False, nz, lineIdx, toolNum, sVal, fVal, opIndex)
                ' Expand bounding box with new segment point
                UpdateBounds(nx, ny, nz, bMinX, bMinY, bMinZ, bMaxX, bMaxY, bMaxZ)
                prev = nextPt
            Next
        End If
    End Sub

    ''' <summary>
    ''' Update bounding vars when points are added or altered.
    ''' </summary>
    Private Sub UpdateBounds(
       ByVal x As Double, ByVal y As Double, ByVal z As Double,
       ByRef minX As Double, ByRef minY As Double, ByRef minZ As Double,
       ByRef maxX As Double, ByRef maxY As Double, ByRef maxZ As Double
    )
        If x < minX Then minX = x
        If y < minY Then minY = y
        If z < minZ Then minZ = z
        If x > maxX Then maxX = x
        If y > maxY Then maxY = y
        If z > maxZ Then maxZ = z

    End Sub

    ''' <summary>
    ''' Map depth to color (blue=low-Z -> red=high-Z).
    ''' </summary>
    Public Function GetDepthColor(ByVal z As Double) As Windows.Media.Color
        ' A flat or empty Z range gives lime green. Otherwise t runs 0..1 across the cut Z range:
        ' at t = 0.6, s = 0.4, which gives (102, 255, 0).
        If _MaxZ <= _MinZ Then Return Windows.Media.Colors.LimeGreen
        Dim t = (z - _MinZ) / (_MaxZ - _MinZ)
        t = Math.Max(0.0, Math.Min(1.0, t))

        ' Rainbow: blue -> cyan -> green -> yellow -> red
        If t < 0.25 Then
            Dim s = t / 0.25
            Return System.Windows.Media.Color.FromRgb(0,
            CByte(s * 255), 255)
        ElseIf t < 0.5 Then
            Dim s = (t - 0.25) / 0.25
            Return System.Windows.Media.Color.FromRgb(0, 255,
                   CByte(255 * (1 - s)))
        ElseIf t < 0.75 Then
            Dim s = (t - 0.5) / 0.25
            Return System.Windows.Media.Color.FromRgb(
                                    CByte(255 * s), 255, 0)
        Else
            Dim s = (t - 0.75) / 0.25
            Return System.Windows.Media.Color.FromRgb(
                                    255, CByte(255 * (1 - s)), 0)
        End If
    End Function

    ''' <summary>
    ''' Map spindle speed (S value) to color for laser power preview.
    ''' Low S -> white/cream (minimal laser effect).
    ''' High S -> burnt red (heavy burn).
    ''' </summary>
    Public Function GetSColor(ByVal s As Double) As Windows.Media.Color
        ' A constant or empty S range gives a fixed red-orange. At t = 0.25 the colour is about
        ' (255, 198, 90), and at t = 1 it is (180, 0, 0).
        If _MaxS <= _MinS Then Return System.Windows.Media.Color.FromRgb(220, 80, 40)
        Dim t = (s - _MinS) / (_MaxS - _MinS)
        t = Math.Max(0.0, Math.Min(1.0, t))

        ' Laser power mapping: white -> cream -> red-orange
        If t < 0.5 Then
            Dim o = t / 0.5
            ' white -> cream -> peach
            Return Windows.Media.Color.FromRgb(255, CByte(255 - o * 115), CByte(180 - o * 180))
        Else
            Dim o = (t - 0.5) / 0.5
            ' peach -> orange -> burnt red (deep burn)
            Return Windows.Media.Color.FromRgb(CByte(255 - o * 75), CByte(140 - o * 140), 0)
        End If
    End Function


    ''' <summary>
    ''' Map engraving S value to wood-burn dark brown tones.
    ''' Low power -> light tan (like wood before/after burn).
    ''' High power -> dark burned-wood brown.
    ''' </summary>
    Public Function GetEngraveColor(ByVal s As Double) As Windows.Media.Color
        ' A constant or empty S range gives the darkest brown. Each channel falls linearly with t,
        ' so t = 0.5 gives about (122, 98, 72).
        If _MaxS <= _MinS Then Return Windows.Media.Color.FromRgb(45, 25, 15)
        Dim t = (s - _MinS) / (_MaxS - _MinS)
        t = Math.Max(0.0, Math.Min(1.0, t))
        ' Interpolate from nearly-white-cream to very dark burnt brown
        Dim r = CByte(200 + -155 * t) ' 200 -> 45
        Dim g = CByte(170 + -145 * t) ' 170 -> 25
        Dim b = CByte(130 + -115 * t) ' 130 -> 15
        Return Windows.Media.Color.FromRgb(r, g, b)
    End Function

    Private Shared Function SplitTokens(ByVal line As String) As String()
        ' Remove comments starting with semicolon or ( sign
        Dim semiIdx = line.IndexOf(";"c)
        If semiIdx >= 0 Then line = line.Substring(0, semiIdx)
        Dim parenIdx = line.IndexOf("("c)
        If parenIdx >= 0 Then line = line.Substring(0, parenIdx)
        line = line.Trim()

        If String.IsNullOrEmpty(line) Then Return Array.Empty(Of String)()

        ' Pad letter commands with spaces to ensure uniform tokenization
        ' e.g., "G1X0.5Y-1.0F100" -> "G1 X0.5 Y-1.0 F100"
        ' This prevents coordinates and codes from being split or missed
        ' when they lack separators.
        Dim sb = New System.Text.StringBuilder(line.Length + 20)
        For i = 0 To line.Length - 1
            Dim c = line(i)
            ' A space goes before every letter that does not already follow whitespace. Because
            ' Build upper-cases the line first, this splits "G1X0.5Y-1" into "G1", "X0.5" and
            ' "Y-1".
            If i > 0 AndAlso Char.IsLetter(c) AndAlso Not Char.IsWhiteSpace(line(i - 1)) Then
                sb.Append(" "c)
            End If
            sb.Append(c)
        Next

        Return sb.ToString().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Return the XYZ position at the END of a given G-code line index.
    ''' Binary-searches cut and rapid segments for the last segment emitted at or
    ''' before that line and returns its end point (including standalone Z-height
    ''' lines with no X/Y change).
    ''' </summary>
    Public Function GetPositionAtLine(ByVal lineIndex As Integer) As Point3D
        Dim bestLine As Integer = -1
        Dim bestPos As Point3D = New Point3D(0, 0, 0)

        ' Search cut segments
        If _CutSegments.Count > 0 AndAlso _CutSegmentLineMap.Count > 0 Then
            Dim lo = 0, hi = _CutSegmentLineMap.Count - 1, bestIdx = -1
            While lo <= hi
                Dim mid = (lo + hi) \ 2
                ' Each list is searched for its last segment whose line is at or before lineIndex.
                ' The list with the later line wins, and a tie keeps the cut list's point.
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

        ' Search rapid segments
        If _RapidSegments.Count > 0 AndAlso _RapidSegmentLineMap.Count > 0 Then
            Dim lo = 0, hi = _RapidSegmentLineMap.Count - 1, bestIdx = -1
            While lo <= hi
                Dim mid = (lo + hi) \ 2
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

        ' Before any motion this is the origin. Lines with no motion report the end of the most
        ' recent earlier move, and G92 shifts are not reflected until a later move.
        Return bestPos
    End Function

    ''' <summary>Return the tool number at a given G-code line index.
    ''' Uses binary search through _ToolChangeMap.</summary>
    Public Function GetToolAtLine(ByVal lineIndex As Integer) As Integer
        If _ToolChangeMap.Count = 0 Then Return 0
        Dim lo = 0, hi = _ToolChangeMap.Count - 1, result = _ToolChangeMap(0).Value
        While lo <= hi
            Dim mid = (lo + hi) \ 2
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
