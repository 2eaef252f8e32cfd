Imports System.Drawing
Imports RalleLor
Imports Xunit

Public Class GToolsTests

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own GTools.
    ''' </summary>
    Private ReadOnly _tools As New GTools()

    ''' <summary>
    ''' Values are compared to two decimal places because path bounds come back as Single and arc
    ''' points land near, but not exactly on, round values.
    ''' </summary>
    Private Shared Sub AssertRect(x As Single, y As Single, w As Single, h As Single, r As RectangleF)
        Assert.Equal(x, r.X, 2)
        Assert.Equal(y, r.Y, 2)
        Assert.Equal(w, r.Width, 2)
        Assert.Equal(h, r.Height, 2)
    End Sub

    <Fact>
    Public Sub SplitStringKeepsTrailingSpacesAndDropsComments()
        ' Each word keeps the space that followed it. Text after ; or inside parentheses is
        ' dropped, and a comment-only line yields one empty string rather than an empty array.
        Assert.Equal({"G1 ", "X10 ", "Y-2.5 "}, _tools.SplitString("G1 X10 Y-2.5 ; cut"))
        Assert.Equal({"G0", "X5"}, _tools.SplitString("G0X5(rapid)"))
        Assert.Equal({""}, _tools.SplitString("(comment only)"))
    End Sub

    <Fact>
    Public Sub GetMaxSizeRectFollowsAbsoluteAndRelativeMoves()
        ' Trace: (10,5), then (-2,20), then G91 makes X5 go to (3,20) and Y-30 go to (3,-10),
        ' giving X -2..10 and Y -10..20. In the second case the rectangle starts at (10,10), so
        ' the origin the job starts from is not counted.
        AssertRect(-2, -10, 12, 30, _tools.GetMaxSizeRect("G0 X10 Y5" & vbLf & "G1 X-2 Y20" & vbLf & "G91" & vbLf & "X5" & vbLf & "Y-30"))
        ' A mode word followed by a move, and lower-case words, are read too.
        AssertRect(10, 10, 5, 5, _tools.GetMaxSizeRect("G91 G0 X10 Y10" & vbLf & "x5 y5"))
    End Sub

    <Fact>
    Public Sub ToolPathDrawsLinesAndArcs()
        ' I/J put the centre at (0,0), and the arc runs counter-clockwise from (10,0) to (-10,0),
        ' so it tops out at (0,10).
        Dim ijArc = _tools.Create2DToolPathGraphicsPath(New List(Of String) From {"G1 X10 Y0", "G3 X-10 Y0 I-10 J0"})
        AssertRect(-10, 0, 20, 10, ijArc.GetBounds())

        ' The comment line is skipped. The chord of 10 equals 2R, so this is a clockwise half
        ' circle about (5,0) through (5,5).
        Dim rArc = _tools.Create2DToolPathGraphicsPath(New List(Of String) From {"(start)", "G0 X0 Y0", "g2 x10 y0 r5"})
        AssertRect(0, 0, 10, 5, rArc.GetBounds())

        ' R shorter than half the chord cannot be placed: the move is drawn straight.
        Dim straight = _tools.Create2DToolPathGraphicsPath(New List(Of String) From {"G2 X10 Y0 R2"})
        ' Only the start and end points are in the path, and no arc points are added.
        Assert.Equal(2, straight.PointCount)
        AssertRect(0, 0, 10, 0, straight.GetBounds())

        ' G21 and G17 are no motions, a spaced G91 makes moves relative, and G02 is an arc.
        Dim modal = _tools.Create2DToolPathGraphicsPath(New List(Of String) From {"G21 G17", "G91 G1 X5 Y0", "X5", "G90 G02 X20 Y0 I5 J0"})
        ' Trace: G91 moves to (5,0) and then (10,0). G02 about (15,0) runs clockwise to (20,0) and
        ' rises to (15,5).
        AssertRect(0, 0, 20, 5, modal.GetBounds())
    End Sub

    <Fact>
    Public Sub ConvertArcsToLinesSplitsSpacedArcsByLength()
        ' The G0 line passes through unchanged, and the arc is replaced by G1 lines whose last one
        ' lands exactly on the programmed end.
        Dim result = _tools.ConvertArcsToLines(New List(Of String) From {"G0 X10 Y0", "G3 X0 Y10 I-10 J0"}, 2)
        ' 15.708 mm at 2 per mm: 31 segments.
        Assert.Equal(32, result.Count)
        Assert.Equal("G0 X10 Y0", result(0))
        Assert.All(result.Skip(1), Sub(l) Assert.StartsWith("G1 X", l))
        Assert.Equal("G1 X0 Y10", result(31))
    End Sub

    <Fact>
    Public Sub ConvertArcsToLinesEnhancedHoldsTheChordTolerance()
        ' The last line has odd spacing, lower case and a comment, to show that non-arc lines are
        ' copied verbatim.
        Dim input As New List(Of String) From {"G0 X10 Y0 Z0", "G3 X0 Y10 I-10 J0 Z-1 F500", "  g1 x5 (back) "}
        Dim result = _tools.ConvertArcsToLinesEnhanced(input, 0.01)
        ' Radius 10 at 0.01 mm allows 0.0894 rad a chord: 18 segments for a quarter turn.
        Assert.Equal(20, result.Count)
        Assert.Equal("G0 X10 Y0 Z0", result(0))
        Assert.Equal("  g1 x5 (back) ", result(19))
        ' The feed is written once, on the first segment, and not repeated. Z is spread linearly,
        ' so segment 9 of 18 sits at -1 × 9/18 = -0.5.
        Assert.EndsWith(" F500", result(1))
        Assert.All(result.Skip(2).Take(17), Sub(l) Assert.DoesNotContain("F", l))
        Assert.Contains(" Z-0.5", result(9))
        Assert.Equal("G1 X0 Y10 Z-1", result(18))
    End Sub

    <Fact>
    Public Sub ConvertArcsToLinesEnhancedTurnsAnArcWithoutEndIntoAFullCircle()
        ' With no X or Y the end equals the start (10,0), so the arc becomes a whole turn.
        Dim result = _tools.ConvertArcsToLinesEnhanced(New List(Of String) From {"G0 X10 Y0", "G2 I-10 J0"}, 0.01)
        ' 2π / 0.0894 rounds up to 71 segments, ending back on the start.
        Assert.Equal(72, result.Count)
        Assert.Equal("G1 X10 Y0", result(71))
        ' ContainsArcs accepts lower case and G03, but not G2.5 or a G2 inside a comment.
        Assert.True(_tools.ContainsArcs(New List(Of String) From {"G0 X1", "g03 x1 i1"}))
        Assert.False(_tools.ContainsArcs(New List(Of String) From {"G0 X1", "G2.5 X1", "(G2)"}))
    End Sub

    <Fact>
    Public Sub ComputeReachPlacesEveryRowInMachineCoordinates()
        Dim moveStart As New GTools.PosSpan With {.Count = 1, .Min = -10, .Max = 10}
        Dim moveWork As New GTools.PosSpan With {.Count = 2, .Min = 0, .Max = 100}
        Dim probe As New GTools.ProbeAxisInfo With {.Count = 3, .FirstLine = 4, .MaxTravel = 5, .MaxTravelLine = 7,
                                                   .RelCount = 1, .RelMin = -5, .RelMax = -5,
                                                   .AbsCount = 1, .AbsMin = -2, .AbsMax = 3}
        Dim g53 As New GTools.MachineMoveInfo With {.Count = 2, .Min = -300, .Max = -10, .FirstLine = 9}
        ' Machine at -200 reading work 50: work zero is at -250.
        Dim reach = GTools.ComputeReach(moveStart, moveWork, probe, g53, -200, 50, -800, False)
        ' Travel -800 with False spans -800..0. Work moves 0..100 are shifted by the work zero to
        ' -250..-150, and the start-relative -10..10 around -200 falls inside that range.
        Assert.Equal(-800.0, reach.TravelLo)
        Assert.Equal(0.0, reach.TravelHi)
        Assert.Equal(-250.0, reach.WorkZero)
        Assert.Equal(-250.0, reach.Job.Low)
        Assert.Equal(-150.0, reach.Job.High)
        Assert.True(reach.JobUsesWorkZero)
        ' The relative probe goes -5 from the current -200 to -205. The absolute probe, -2..3 from
        ' the work zero, spans -252..-247, and Probe is the union of both.
        Assert.Equal(-205.0, reach.ProbeRel.Low)
        Assert.True(reach.ProbeFromNow)
        Assert.Equal(-252.0, reach.ProbeAbs.Low)
        Assert.Equal(-247.0, reach.ProbeAbs.High)
        Assert.Equal(-252.0, reach.Probe.Low)
        Assert.Equal(-205.0, reach.Probe.High)
        ' Three probes minus one relative and one absolute leave one unplaced. ProbeLine reports
        ' MaxTravelLine 7, not FirstLine 4.
        Assert.Equal(1, reach.ProbeUnplaced)
        Assert.Equal(7, reach.ProbeLine)
        ' G53 moves are already in machine coordinates and pass through unchanged.
        Assert.Equal(-300.0, reach.Machine.Low)
        Assert.Equal(-10.0, reach.Machine.High)
        Assert.Equal(9, reach.MachineLine)

        ' Travel 800 with True spans 0..800. Start-relative moves sit around the current 20,
        ' giving 10..30, and inputs passed as Nothing leave their ranges empty.
        Dim startOnly = GTools.ComputeReach(moveStart, Nothing, Nothing, Nothing, 20, 0, 800, True)
        Assert.Equal(0.0, startOnly.TravelLo)
        Assert.Equal(800.0, startOnly.TravelHi)
        Assert.Equal(10.0, startOnly.Job.Low)
        Assert.Equal(30.0, startOnly.Job.High)
        Assert.False(startOnly.JobUsesWorkZero)
        Assert.False(startOnly.Probe.Has)
        Assert.False(startOnly.Machine.Has)
    End Sub

    <Fact>
    Public Sub CalculateJobTimeCURRUsesTheEstimator()
        ' CalculateJobTimeCURR splits on CRLF and hands the lines to the estimator with Nothing
        ' limits. Empty text gives 0.
        Assert.Equal(JobTimeEstimator.EstimateSeconds({"G1 X10 F3000", "G4 P0.5"}, Nothing),
                     _tools.CalculateJobTimeCURR("G1 X10 F3000" & vbCrLf & "G4 P0.5"))
        Assert.Equal(0.0, _tools.CalculateJobTimeCURR(""))
    End Sub

    <Fact>
    Public Sub CalculateJobTimeAddsTrapezoidsAndDwells()
        ' 10 mm at 10 mm/s and 100 mm/s²: 0.1 s up, 0.1 s down, 9 mm cruise (0.9 s).
        ' 0.5 mm peaks at sqrt(0.5 * 100) = 7.07 mm/s: 0.1414 s. The first line comes before any motion.
        Dim t = _tools.CalculateJobTime("X5 Y5" & vbLf & "G1 X10 F600" & vbLf & "G1 X10.5" & vbLf & "G4 P2",
                                        100, 100, 100, 100, 100, 100)
        ' Each move is timed from rest to rest on its own, and the G4 P2 dwell adds 2 s.
        Assert.Equal(1.1 + 0.141421 + 2, t, 5)
    End Sub

    <Fact>
    Public Sub GetGCodeStateAtLineReplaysTheModalState()
        Dim lines As New List(Of String) From {
            "G21 G90", "T02 M06", "M03 S12000", "G0 X10 Y20 Z5", "G01 Z-1 F300 ; plunge",
            "G91 G1 X5 Y-5", "G4 P1.5", "G18", "G92 X0 Y0", "G38.2 Z-10", "G53 G0 Z-2", "G20"}

        ' The count 5 replays the first five lines, up to and including the plunge. G01 is stored
        ' as G1, the ; comment is ignored, and with no plane word the plane is G17.
        Dim atPlunge = _tools.GetGCodeStateAtLine(lines, 5)
        Assert.Equal(10.0F, atPlunge.X)
        Assert.Equal(20.0F, atPlunge.Y)
        Assert.Equal(-1.0F, atPlunge.Z)
        Assert.Equal("G90", atPlunge.PositionMode)
        Assert.Equal("G21", atPlunge.UnitMode)
        Assert.Equal("G17", atPlunge.Plane)
        Assert.Equal("G1", atPlunge.LastMotionType)

        Dim atEnd = _tools.GetGCodeStateAtLine(lines, lines.Count)
        ' G91 X5 Y-5 takes (10,20) to (15,15). The later G92, G38.2 and G53 leave the reported X,
        ' Y and Z as they were, and G20 changes the unit mode without scaling them.
        Assert.Equal(15.0F, atEnd.X)
        Assert.Equal(15.0F, atEnd.Y)
        Assert.Equal(-1.0F, atEnd.Z)
        Assert.Equal("G91", atEnd.PositionMode)
        Assert.Equal("G20", atEnd.UnitMode)
        Assert.Equal("G18", atEnd.Plane)
        ' Feed, spindle and tool survive to the end. T02 and M03 lose their leading zero, and the
        ' dwell duration is kept.
        Assert.Equal(300.0F, atEnd.FeedRate)
        Assert.Equal(12000.0F, atEnd.SpindleSpeed)
        Assert.Equal("M3", atEnd.SpindleState)
        Assert.Equal("T2", atEnd.CurrentTool)
        Assert.Equal(1.5F, atEnd.MaxDwellDuration)
    End Sub

    <Fact>
    Public Sub JobStartUpGcodeBuildsTheRestartPreamble()
        Dim lines As New List(Of String) From {"G21", "G90", "M3 S12000", "G0 X0 Y0 Z5", "G1 Z-1 F300", "G1 X50 Y20", "G1 X60 Y10"}
        ' Six lines are replayed, so the tool is put back where G1 X50 Y20 left it: raise to the
        ' safe height 5, move over, start the spindle, lower to Z-1, then restore plane and feed.
        Assert.Equal({"G21", "G90", "G0 Z5", "G0 X50 Y20", "M3 S12000", "G0 Z-1", "G17 F300", ""},
                     _tools.JobStartUpGcode(lines, 6, 5, False))
        ' A laser is switched on only once it is in place.
        Assert.Equal({"G21", "G90", "G0 Z5", "G0 X50 Y20", "G0 Z-1", "M3 S12000", "G17 F300", ""},
                     _tools.JobStartUpGcode(lines, 6, 5, True))
        ' With seven lines the count must be between 1 and 7.
        Assert.Throws(Of ArgumentException)(Function() _tools.JobStartUpGcode(lines, 0, 5, False))
        Assert.Throws(Of ArgumentException)(Function() _tools.JobStartUpGcode(lines, 8, 5, False))
    End Sub

    <Fact>
    Public Sub GetStartupGCodeWritesFeed1000WhenNoneWasFound()
        ' FeedRate is left at 0, so F1000 is written. Plane is empty, so the feed line starts with
        ' a space, and the lines are joined with CRLF and end with a blank line.
        Dim state As New GTools.GCodeState With {.SpindleState = "M3", .SpindleSpeed = 8000, .MaxDwellDuration = 2}
        Assert.Equal("M3 S8000" & vbCrLf & "G4 P2" & vbCrLf & " F1000" & vbCrLf & vbCrLf,
                     _tools.GetStartupGCode(state, 5, False))
    End Sub

    <Fact>
    Public Sub NumbersKeepTheDecimalPointUnderACommaCulture()
        ' de-DE writes a comma as the decimal separator, so this checks that parsing and output
        ' keep a point. The culture is restored in Finally so later tests on this thread are not
        ' affected.
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim lines As New List(Of String) From {"G0 X1.5 Y2.25 Z0.5", "G1 X3"}
            ' Two lines are replayed: X3 comes from the second line, and Y2.25 and Z0.5 from the
            ' first. No spindle word means no M line, and F1000 is the fallback.
            Assert.Equal({"G0 Z5.5", "G0 X3 Y2.25", "G0 Z0.5", "G17 F1000", ""}, _tools.JobStartUpGcode(lines, 2, 5.5, False))
            AssertRect(1.5, 2.25, 1.5, 0, _tools.GetMaxSizeRect("G0 X1.5 Y2.25" & vbLf & "G1 X3"))
            Assert.Equal("G1 X0 Y10.5", _tools.ConvertArcsToLines(New List(Of String) From {"G0 X10.5 Y0", "G3 X0 Y10.5 I-10.5 J0"}, 1).Last())
            Assert.StartsWith("G99" & Environment.NewLine & "G00 X5 Y0 Z4.00", _tools.GenerateThreadMillingGCode(6, 10, 8.5, 1.5, 10, 2, 800, 200))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub RotateCoordTurnsInTheChosenPlane()
        Dim quarter = Math.PI / 2
        ' Each call makes a counter-clockwise quarter turn in the chosen plane: G17 takes X to Y,
        ' G18 takes Z to X, and G19 takes Y to Z. The plane code is case-insensitive, and any
        ' other code throws.
        AssertPoint({0, 1, 0}, _tools.RotateCoord(1, 0, 0, quarter, "G17"))
        AssertPoint({1, 0, 0}, _tools.RotateCoord(0, 0, 1, quarter, "g18"))
        AssertPoint({0, 0, 1}, _tools.RotateCoord(0, 1, 0, quarter, "G19"))
        Assert.Throws(Of ArgumentException)(Function() _tools.RotateCoord(1, 0, 0, quarter, "G20"))
    End Sub

    Private Shared Sub AssertPoint(expected As Double(), actual As Double())
        For i = 0 To 2
            Assert.Equal(expected(i), actual(i), 9)
        Next
    End Sub

    <Fact>
    Public Sub ProcessG68GCodeListsOneEntryPerWord()
        Dim lines As New List(Of String) From {"; header", "(part)", "T1 M6", "G01 X10 Y5", "M03 S1000"}
        ' Comment lines and the T1 M6 tool change are left out, and every other word becomes its
        ' own entry with leading zeros dropped.
        Assert.Equal({"G1", "X10", "Y5", "M3", "S1000"}, _tools.ProcessG68GCode(lines))

        ' With ForceG68 the G68 and G69 words themselves are dropped, and moves turn about the given pivot.
        lines.InsertRange(3, {"G68 X0 Y0 R90", "G69"})
        Assert.Equal({"X0", "Y0 R90", "G01 X10 Y5", "M3", "S1000"}, _tools.ProcessG68GCode(lines, True))
        ' With pivot (5,5) and 90°, the point (10,0) is (5,-5) from the pivot. Turned, that offset
        ' becomes (5,5), giving (10,10).
        Assert.Equal({"G1 X10 Y10"}, _tools.ProcessG68GCode(New List(Of String) From {"G1 X10 Y0"}, True, 5, 5, 90))

        ' A G68 line turns the moves after it about its point until G69.
        Assert.Equal({"X0", "Y0 R90", "G1 X0 Y10", "G1", "X10", "Y0"},
                     _tools.ProcessG68GCode(New List(Of String) From {"G68 X0 Y0 R90", "G1 X10 Y0", "G69", "G1 X10 Y0"}))
    End Sub

    <Fact>
    Public Sub GenerateThreadMillGCodeTakesPitchFromTheThread()
        ' M10 has a 1.5 mm pitch, so the helix radius is 0.75; two passes reach 3 mm.
        Dim code = _tools.GenerateThreadMillGCode(GTools.ThreadType.M10, 3, 2, 12000, 500)
        Dim lines = code.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' Each pass starts at 180° on the circle of radius 0.75.
        Assert.Equal(2, lines.Count(Function(l) l = "G0 X-0.75 Y0 ; Position to start of helix"))
        ' Each pass is one helical turn in 72 steps of 5 degrees about (0,0), down to its depth.
        Assert.Equal(144, lines.Count(Function(l) l.StartsWith("G3 X")))
        Assert.Contains("G3 X-0.7471 Y-0.0654 Z-0.0208 I0.75 J0 ; Counterclockwise helix", lines)
        Assert.Contains("G3 X-0.75 Y0 Z-1.5 I0.7471 J-0.0654 ; Counterclockwise helix", lines)
        Assert.Contains("G3 X-0.75 Y0 Z-3 I0.7471 J-0.0654 ; Counterclockwise helix", lines)
        Assert.Contains("F500 ; Set feed rate", lines)
        ' No G20 line is written.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("G20"))
    End Sub

    <Fact>
    Public Sub GenerateThreadMillingGCodeRunsTheHelixOverTheLength()
        Dim code = _tools.GenerateThreadMillingGCode(6, 10, 8.5, 1.5, 10, 2, 800, 200)
        ' Z is written with two decimals.
        Assert.Contains("G00 X5 Y0 Z4.00", code)
        Assert.Contains("G01 F200 Z1.00", code)
        ' 10 / 1.5 rounds to 7, so eight passes: i = 0 to 7.
        Assert.Equal(8, code.Split({"I0.75 J0"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(8, code.Split({"I-0.75 J0"}, StringSplitOptions.None).Length - 1)
        ' Each move is one line, climbing in Z by the pitch.
        Assert.Contains(Environment.NewLine & "G02 F800 X5 Y0 I0.75 J0 Z1.00" & Environment.NewLine & "G03 F800 X5 Y0 I-0.75 J0 Z2.50" & Environment.NewLine, code)
        ' Pass i writes its G02 at Z 1 + 1.5i and its G03 at Z 2.5 + 1.5i. Pass 7 therefore ends
        ' at 13.00, and the next level, 14.50, is never written.
        Assert.Contains("G03 F800 X5 Y0 I-0.75 J0 Z13.00", code)
        Assert.DoesNotContain("Z14.50", code)
        ' The program ends by retracting to Z10.
        Assert.EndsWith("G00 Z10" & Environment.NewLine, code)
    End Sub
End Class
