Imports System.Globalization
Imports System.Math

'''<summary>Nominal motion limits used by <see cref="JobTimeEstimator"/> to plan a job's
'''time with an acceleration-limited velocity planner. Editable.</summary>
Public Class MotionLimits
    Public MaxRateX As Double = 5000.0   'mm/min, cartesian X cap
    Public MaxRateY As Double = 5000.0
    Public MaxRateZ As Double = 1500.0
    Public AccelX As Double = 250.0      'mm/s²
    Public AccelY As Double = 250.0
    Public AccelZ As Double = 150.0
    Public JunctionDeviation As Double = 0.01
    Public ArcTolerance As Double = 0.002
    Public LaserMode As Boolean = False
    ''' <summary>
    ''' Values below 2 still keep three blocks buffered.
    ''' </summary>
    Public PlannerBlocks As Integer = 16
    Public FromController As Boolean = False 'informational only; not used by the estimator

    ''' <summary>
    ''' This shared default applies to every later estimate that omits limits.
    ''' </summary>
    Public Shared Property Current As MotionLimits = New MotionLimits
End Class

'''<summary>Estimates a job's run time the way grbl plans it: every G-code move
'''is a "block", and each block is given an entry speed limited by the machine (per-axis
'''maximum speed, per-axis acceleration, junction deviation and the nominal feed rate).
'''A backward/forward pass assigns the entry speeds, and the time of each block is
'''integrated as a trapezoid over its acceleration / cruise / deceleration phases.
'''Arcs are tessellated like grbl's <strong>mc_arc</strong>.</summary>
Public NotInheritable Class JobTimeEstimator

    '''<summary>Feed used to plan a feed move when no feed has been programmed yet.</summary>
    Private Const FallbackFeedMmMin As Double = 1000.0

    '''<summary>Feed used for a G38 probe move when no F word has been seen.</summary>
    Private Const ProbeFallbackFeedMmMin As Double = 100.0

    Private ReadOnly _lim As MotionLimits
    ''' <summary>
    ''' Entries accumulate, because one line can contribute several arc segments plus a dwell.
    ''' </summary>
    Private ReadOnly _dur As Double()             'planned seconds per line index; mutated as the pass executes
    Private ReadOnly _buf As New List(Of Block)   'planner window of blocks not yet executed

    Private _havePrev As Boolean
    Private _prevUx As Double                     'previous block's unit direction and nominal speed² (cross-block limits)
    Private _prevUy As Double
    Private _prevUz As Double
    Private _prevNomSq As Double

    Private Sub New(limits As MotionLimits, lineCount As Integer)
        _lim = If(limits, New MotionLimits)
        _dur = New Double(Max(0, lineCount) - 1) {}
    End Sub

    '''<summary>Planned seconds per line of <paramref name="lines"/> (indexed like the
    '''file).</summary>
    Public Shared Function EstimateLineSeconds(lines As IList(Of String), Optional limits As MotionLimits = Nothing) As Double()
        ' A Nothing lines argument yields an empty array, and a Nothing limits argument falls
        ' back to MotionLimits.Current.
        If lines Is Nothing Then Return {}
        With New JobTimeEstimator(If(limits, MotionLimits.Current), lines.Count)
            .Run(lines)
            Return ._dur
        End With
    End Function

    '''<summary>Total planned job seconds — identical to summing <see cref="EstimateLineSeconds"/>.</summary>
    Public Shared Function EstimateSeconds(lines As IList(Of String), Optional limits As MotionLimits = Nothing) As Double
        Dim total As Double = 0.0
        For Each secs As Double In EstimateLineSeconds(lines, limits)
            total += secs
        Next
        Return total
    End Function

    Private Sub Run(lines As IList(Of String))
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim cx As Double = 0.0
        Dim cy As Double = 0.0
        Dim cz As Double = 0.0
        Dim absolute As Boolean = True            'G90/G91
        Dim unitFactor As Double = 1.0            'G20 inch -> ×25.4
        Dim motionMode As Integer = 0             'G0/G1/G2/G3/G38; persists into subsequent lines like grbl's gm.motion_mode
        Dim curFeed As Double = 0.0               'mm/min as programmed
        Dim xyPlane As Boolean = True             'G17 vs G18/G19 — arcs are only tessellated in the XY plane
        Dim spindleRun As Boolean = False         'M3/M4 running; M5 stops it
        Dim spindleSpeed As Double = 0.0
        Dim laserMode As Boolean = _lim.LaserMode
        'laserMode starts from the limits and is switched on by M4 for the rest of the job;
        'in laser mode an S change does not force a synchronization stop.

        For idx As Integer = 0 To lines.Count - 1
            Dim c As String = StripComments(lines(idx))
            If c.Length = 0 Then Continue For

            Dim haveX As Boolean = False
            Dim haveY As Boolean = False
            Dim haveZ As Boolean = False
            Dim haveI As Boolean = False
            Dim haveJ As Boolean = False
            Dim haveR As Boolean = False
            Dim x As Double = 0.0
            Dim y As Double = 0.0
            Dim z As Double = 0.0
            Dim iArc As Double = 0.0
            Dim jArc As Double = 0.0
            Dim rArc As Double = 0.0
            Dim isGotoG53 As Boolean = False
            Dim isRetract As Boolean = False
            Dim isG92 As Boolean = False
            Dim isG10 As Boolean = False
            Dim isToolLength As Boolean = False
            Dim isPause As Boolean = False
            Dim lWord As Integer = -1
            Dim dwell As Double = 0.0
            Dim feedWord As Double = -1.0
            Dim sWord As Double = -1.0
            Dim StatusChanged As Boolean = False      'a sync "stop" is required
            Dim spindleCmd As Integer = 0             'M3/M4/M5 seen on this line

            ' Removing every '0' makes M06 match like M6. Tool changes force a full stop.
            If c(0) = "T"c OrElse c.Replace("0", "").StartsWith("M6") Then StatusChanged = True

            Dim p As Integer = 0
            Dim v As Double
            While p < c.Length
                Dim ch As Char = c(p)
                p += 1
                If ch < "A"c OrElse ch > "Z"c Then Continue While
                Dim s As Integer = p
                ' Spaces inside a number are allowed, but a space followed by a letter ends
                ' the word, so "G1 X10" splits into G1 and X10.
                While p < c.Length AndAlso (Char.IsDigit(c(p)) OrElse c(p) = "."c OrElse c(p) = "-"c OrElse c(p) = "+"c OrElse c(p) = " "c)
                    'Stop before the next letter word
                    If c(p) = " "c AndAlso p + 1 < c.Length AndAlso Char.IsLetter(c(p + 1)) Then Exit While
                    p += 1
                End While
                ' A word whose number does not parse is skipped. Letters not handled below,
                ' such as N, are ignored.
                If Not Double.TryParse(c.Substring(s, p - s).Replace(" ", ""), NumberStyles.Float, inv, v) Then Continue While
                Select Case ch
                    Case "G"c
                        Select Case v
                            Case 0
                                motionMode = 0
                            Case 1
                                motionMode = 1
                            Case 2
                                motionMode = 2
                            Case 3
                                motionMode = 3
                            Case 4
                                isPause = True
                            Case 10
                                isG10 = True
                            Case 17
                                xyPlane = True
                            Case 18, 19
                                xyPlane = False
                            Case 20
                                unitFactor = 25.4
                            Case 21
                                unitFactor = 1.0
                            Case 28, 30
                                isRetract = True
                            Case 53
                                isGotoG53 = True
                            Case 80
                                ' Mode -1 falls to the Case Else of the motion Select and is
                                ' timed as a rapid.
                                motionMode = -1
                            Case 90
                                absolute = True
                            Case 91
                                absolute = False
                            Case 92
                                isG92 = True
                            Case Else
                                ' G38.x and G43.x have a fractional part, so they land here
                                ' rather than on an exact case.
                                If v >= 38.0 AndAlso v < 39.0 Then motionMode = 38
                                If v >= 43.0 AndAlso v < 44.0 Then isToolLength = True
                        End Select
                    Case "M"c
                        Select Case CInt(Fix(v))
                            Case 0, 1, 2, 6, 7, 8, 9, 30
                                StatusChanged = True
                            Case 3
                                spindleCmd = 3
                            Case 4
                                spindleCmd = 4
                            Case 5
                                spindleCmd = 5
                        End Select
                    Case "X"c
                        x = v
                        haveX = True
                    Case "Y"c
                        y = v
                        haveY = True
                    Case "Z"c
                        z = v
                        haveZ = True
                    Case "I"c
                        iArc = v
                        haveI = True
                    Case "J"c
                        jArc = v
                        haveJ = True
                    Case "R"c
                        rArc = v
                        haveR = True
                    Case "F"c
                        feedWord = v
                    Case "S"c
                        sWord = v
                    Case "P"c
                        dwell = v
                    Case "L"c
                        lWord = CInt(Fix(v))
                End Select
            End While

            ' This runs after the whole line is parsed, so a G20 or G21 anywhere on the line
            ' applies to its F and axis words. F0 keeps the previous feed.
            If feedWord > 0.0 Then curFeed = feedWord * unitFactor
            ' Once M4 is seen, laser mode stays on for the rest of the job.
            If spindleCmd = 4 Then laserMode = True
            If spindleCmd <> 0 Then
                Dim spindleOn As Boolean = Not (spindleCmd = 5)
                ' Only an actual change of spindle state forces a stop; a repeated M3 does
                ' not.
                If spindleOn <> spindleRun Then StatusChanged = True
                spindleRun = spindleOn
            End If
            If sWord >= 0.0 AndAlso sWord <> spindleSpeed Then
                If spindleRun AndAlso Not laserMode Then StatusChanged = True
                spindleSpeed = sWord
            End If
            ' The stop comes before the line's own motion, so a move on the same line starts
            ' from rest.
            If StatusChanged Then
                Sync()
            End If

            If isPause Then
                ' Queued motion finishes before the dwell, and P is added to this line as
                ' seconds.
                Sync()
                If dwell > 0.0 Then _dur(idx) += dwell
            ElseIf isG92 OrElse (isG10 AndAlso lWord = 20) Then
                'G92 and G10 L20 set the current position without moving
                If haveX Then cx = x * unitFactor
                If haveY Then cy = y * unitFactor
                If haveZ Then cz = z * unitFactor
            ElseIf Not isG10 AndAlso Not isToolLength AndAlso Not isGotoG53 Then
                'Get the new movement result
                Dim nx As Double = cx
                Dim ny As Double = cy
                Dim nz As Double = cz
                If haveX Then nx = If(absolute, x * unitFactor, cx + x * unitFactor)
                If haveY Then ny = If(absolute, y * unitFactor, cy + y * unitFactor)
                If haveZ Then nz = If(absolute, z * unitFactor, cz + z * unitFactor)
                If isRetract Then
                    'G28/G30: rapid to the given point
                    AddMove(idx, nx - cx, ny - cy, nz - cz, 0.0, True)
                    cx = nx
                    cy = ny
                    cz = nz
                Else
                    'Arcs and cycle moves
                    Dim isArc As Boolean = motionMode = 2 OrElse motionMode = 3
                    ' A line without axis words is not a move, except an arc given only I/J.
                    If haveX OrElse haveY OrElse haveZ OrElse (isArc AndAlso (haveI OrElse haveJ)) Then
                        Select Case motionMode
                            Case 1
                                AddMove(idx, nx - cx, ny - cy, nz - cz, If(curFeed > 0.0, curFeed, FallbackFeedMmMin), False)
                            Case 2, 3
                                Dim arcFeed As Double = If(curFeed > 0.0, curFeed, FallbackFeedMmMin)
                                If xyPlane Then
                                    AddArc(idx, cx, cy, cz, nx, ny, nz, iArc * unitFactor, jArc * unitFactor, rArc * unitFactor, haveI OrElse haveJ, haveR, motionMode = 2, arcFeed)
                                Else
                                    ' Arcs outside the XY plane are timed as their straight
                                    ' chord.
                                    AddMove(idx, nx - cx, ny - cy, nz - cz, arcFeed, False)
                                End If
                            Case 38
                                Sync()
                                Dim dx As Double = nx - cx
                                Dim dy As Double = ny - cy
                                Dim dz As Double = nz - cz
                                ' A Z-only downward probe from above zero stops at Z 0. From Z
                                ' 5 with Z-20, the probe travels 5 mm.
                                If Not haveX AndAlso Not haveY AndAlso dz < 0.0 AndAlso cz > 0.0 Then dz = Max(dz, -cz)
                                Dim probeFeed As Double = If(curFeed > 0.0, curFeed, ProbeFallbackFeedMmMin)
                                AddMove(idx, dx, dy, dz, probeFeed, False)
                                Sync()
                                cx += dx
                                cy += dy
                                cz += dz
                                ' The position was already advanced by the possibly clamped
                                ' delta, so the common update below is skipped.
                                Continue For
                            Case Else
                                AddMove(idx, nx - cx, ny - cy, nz - cz, 0.0, True)
                        End Select
                        cx = nx
                        cy = ny
                        cz = nz
                    End If
                End If
            End If
        Next

        ' This flushes the remaining blocks so every buffered move is timed.
        Sync()
    End Sub

    '''<summary>Strips parens comments and ';' comments and normalises to upper case.</summary>
    Private Shared Function StripComments(raw As String) As String
        If String.IsNullOrEmpty(raw) Then Return ""
        Dim sb As New System.Text.StringBuilder(raw.Length)
        Dim depth As Integer = 0
        For Each ch As Char In raw
            If ch = "("c Then
                ' Parentheses nest, and a stray ')' at depth 0 is dropped.
                depth += 1
            ElseIf ch = ")"c Then
                If depth > 0 Then depth -= 1
            ElseIf depth = 0 Then
                ' ';' ends the line only outside parentheses.
                If ch = ";"c Then Exit For
                sb.Append(Char.ToUpperInvariant(ch))
            End If
        Next
        Return sb.ToString().Trim()
    End Function

    '''<summary>Decompose one G2/G3 into the planner blocks it tessellates to, mirroring
    '''grbl's <strong>mc_arc</strong>: the centre comes from I/J (or R), the segment count
    '''is derived from ARC_TOLERANCE and the travel is cut into that many linear moves.
    '''Segments reuse <see cref="AddMove"/>, so each sub-move gets trapezoid timing and
    '''chord-to-chord cornering.</summary>
    Private Sub AddArc(line As Integer, x0 As Double, y0 As Double, z0 As Double, x1 As Double, y1 As Double, z1 As Double, i As Double, j As Double, r As Double, haveIJ As Boolean, haveR As Boolean, cw As Boolean, feed As Double)
        Dim cx As Double
        Dim cy As Double

        If haveIJ Then
            cx = x0 + i
            cy = y0 + j
        ElseIf haveR Then
            Dim dx As Double = x1 - x0
            Dim dy As Double = y1 - y0
            Dim dd As Double = dx * dx + dy * dy
            If dd < 0.0000001 Then
                AddMove(line, x1 - x0, y1 - y0, z1 - z0, feed, False)
                Return
            End If
            ' h is the squared distance from the chord midpoint to the centre. An R shorter
            ' than half the chord clamps h to 0, which puts the centre on the midpoint.
            Dim h As Double = r * r - dd / 4.0
            If h < 0.0 Then h = 0.0
            Dim hh As Double = Sqrt(h / dd)
            Dim sg As Double = If(cw, -1.0, 1.0) * If(r < 0.0, -1.0, 1.0)
            ' From (0,0) to (10,0) with R 10 counter-clockwise, dd is 100, h is 75, hh is
            ' 0.866 and the centre is (5, 8.66). Clockwise or a negative R flips the centre to
            ' the other side of the chord.
            cx = x0 + dx / 2.0 - sg * hh * dy
            cy = y0 + dy / 2.0 + sg * hh * dx
        Else
            AddMove(line, x1 - x0, y1 - y0, z1 - z0, feed, False)
            Return
        End If

        ' The radius is taken from the start point only.
        Dim radius As Double = Sqrt((x0 - cx) * (x0 - cx) + (y0 - cy) * (y0 - cy))
        If radius < 0.000001 Then
            AddMove(line, x1 - x0, y1 - y0, z1 - z0, feed, False)
            Return
        End If

        Dim a0 As Double = Atan2(y0 - cy, x0 - cx)
        Dim sweep As Double = Atan2(y1 - cy, x1 - cx) - a0
        ' A clockwise sweep must be negative and a counter-clockwise one positive. Equal start
        ' and end angles give a full circle.
        If cw Then
            If sweep >= -0.0000001 Then sweep -= 2.0 * PI
        Else
            If sweep <= 0.0000001 Then sweep += 2.0 * PI
        End If

        Dim tol As Double = Max(0.0001, _lim.ArcTolerance)
        Dim faceted As Double = tol * (2.0 * radius - tol)
        ' A radius of 10, tolerance 0.002 and a quarter turn give floor(7.854 / 0.19999) = 39
        ' segments.
        Dim segs As Double = If(faceted > 0.0, Floor(Abs(0.5 * sweep * radius) / Sqrt(faceted)), 0.0)
        ' With fewer than one segment, the arc is timed as one straight move.
        If Double.IsNaN(segs) OrElse segs < 1.0 Then
            AddMove(line, x1 - x0, y1 - y0, z1 - z0, feed, False)
            Return
        End If
        Dim n As Integer = CInt(Min(segs, 20000.0))

        Dim px As Double = x0
        Dim py As Double = y0
        Dim pz As Double = z0
        For k As Integer = 1 To n
            Dim nx As Double
            Dim ny As Double
            Dim nz As Double
            ' The last segment ends exactly on the programmed end point, so Cos/Sin rounding
            ' does not shift the position carried into the next line.
            If k = n Then
                nx = x1
                ny = y1
                nz = z1
            Else
                Dim a As Double = a0 + sweep * k / n
                nx = cx + radius * Cos(a)
                ny = cy + radius * Sin(a)
                ' Z is interpolated linearly with the sweep.
                nz = z0 + (z1 - z0) * k / n
            End If
            AddMove(line, nx - px, ny - py, nz - pz, feed, False)
            px = nx
            py = ny
            pz = nz
        Next
    End Sub

    '''<summary>Largest value along the unit direction (<paramref name="ux"/>,
    '''<paramref name="uy"/>,<paramref name="uz"/>) that keeps every axis within its
    '''limit — used for rate and acceleration alike.</summary>
    Private Shared Function LimitByAxis(limX As Double, limY As Double, limZ As Double, ux As Double, uy As Double, uz As Double) As Double
        Dim lim As Double = Double.MaxValue
        ' A 45° XY move has ux 0.707, so a 5000 mm/min X cap allows 7071 mm/min along the
        ' path. A 45° XZ move is held to 1500/0.707 = 2121 mm/min by Z.
        If Abs(ux) > 0.0000001 Then lim = Min(lim, limX / Abs(ux))
        If Abs(uy) > 0.0000001 Then lim = Min(lim, limY / Abs(uy))
        If Abs(uz) > 0.0000001 Then lim = Min(lim, limZ / Abs(uz))
        Return lim
    End Function

    '''<summary>Append one planner block (straight move) and run the replanner; execute
    '''the oldest block once the window exceeds PLANNER_BLOCKS.</summary>
    Private Sub AddMove(line As Integer, dx As Double, dy As Double, dz As Double, feedMmMin As Double, rapid As Boolean)
        Dim len As Double = Sqrt(dx * dx + dy * dy + dz * dz)
        ' Zero-length moves and out-of-range line indexes add no block and leave the previous
        ' direction untouched.
        If len < 0.000001 OrElse line < 0 OrElse line >= _dur.Length Then Return

        Dim ux As Double = dx / len
        Dim uy As Double = dy / len
        Dim uz As Double = dz / len
        Dim b As Block
        b.Line = line
        b.Len = len
        b.Accel = LimitByAxis(Pos(_lim.AccelX), Pos(_lim.AccelY), Pos(_lim.AccelZ), ux, uy, uz)

        Dim rateLimit As Double = LimitByAxis(Pos(_lim.MaxRateX), Pos(_lim.MaxRateY), Pos(_lim.MaxRateZ), ux, uy, uz) / 60.0  'mm/s
        ' Rapids and moves with no feed run at the axis-limited rate, while a feed move is
        ' capped by it. Feeds are in mm/min; the planner works in mm/s.
        Dim nomSpeed As Double = If(rapid OrElse feedMmMin <= 0.0, rateLimit, Min(feedMmMin / 60.0, rateLimit))
        b.NomSq = nomSpeed * nomSpeed

        'Junction limit against the previous block (junction deviation model):
        'v² = accel*delta*sin(half-angle)/(1-sin(half-angle))
        Dim maxEntry As Double = 0.0
        If _havePrev Then
            ' This is the negated dot product of the two unit directions, so it is 1 for a
            ' full reversal and -1 for a straight continuation.
            Dim cos As Double = -(_prevUx * ux + _prevUy * uy + _prevUz * uz)
            If cos > 0.999999 Then
                maxEntry = 0.0   'full reversal: stop at the junction
            ElseIf cos < -0.999999 Then
                maxEntry = Double.MaxValue  'collinear: unconstrained by cornering
            Else
                Dim wx As Double = ux - _prevUx
                Dim wy As Double = uy - _prevUy
                Dim wz As Double = uz - _prevUz
                Dim w As Double = Sqrt(wx * wx + wy * wy + wz * wz)
                ' The junction acceleration is taken along the direction of the velocity
                ' change, not along the new block.
                Dim jaccel As Double = If(w > 0.0000001, LimitByAxis(Pos(_lim.AccelX), Pos(_lim.AccelY), Pos(_lim.AccelZ), wx / w, wy / w, wz / w), b.Accel)
                ' This is the sine of half the junction angle. For an X move followed by a Y
                ' move, cos is 0, sin is 0.707 and sin/(1-sin) is 2.414. The change direction
                ' is diagonal, so jaccel is 250/0.707 = 353.6, and with deviation 0.01 the
                ' limit is 8.54 (mm/s)², about 175 mm/min.
                Dim sin As Double = Sqrt(0.5 * (1.0 - cos))
                ' The deviation is floored at 0.0001 mm so that a zero setting does not force
                ' a stop at every corner.
                maxEntry = Max(0.0, jaccel * Max(0.0001, _lim.JunctionDeviation) * sin / (1.0 - sin))
            End If
            ' The junction speed never exceeds either block's nominal speed. All values here
            ' are squared speeds in (mm/s)².
            b.MaxEntrySq = Min(maxEntry, Min(b.NomSq, _prevNomSq))
        Else
            ' The first block after the start or after a Sync enters from rest.
            b.MaxEntrySq = 0.0
        End If
        _buf.Add(b)
        _havePrev = True
        _prevUx = ux
        _prevUy = uy
        _prevUz = uz
        _prevNomSq = b.NomSq

        Replan()
        ' Blocks stay buffered until the window holds more than Max(2, PlannerBlocks), so a
        ' later move can still raise their exit speed. Their time is charged to their own line
        ' whenever they execute.
        If _buf.Count > Max(2, _lim.PlannerBlocks) Then ExecuteOldest()
    End Sub

    Private Shared Function Pos(v As Double) As Double
        ' Non-positive limits are replaced by 1.0, so no limit can become zero or negative.
        Return If(v > 0.0, v, 1.0)
    End Function

    '''<summary>Re-run the reverse and forward passes over the buffered block window.
    '''The oldest block's entry speed is kept as already planned.</summary>
    Private Sub Replan()
        Dim n As Integer = _buf.Count
        If n = 0 Then Return

        'Reverse pass: entry speed may not exceed what the following block's entry
        'speed can still be braked down from over this block's length.
        For k As Integer = n - 1 To 1 Step -1
            Dim b As Block = _buf(k)
            Dim succ As Double = If(k = n - 1, 0.0, _buf(k + 1).EntrySq)
            b.EntrySq = Min(b.MaxEntrySq, succ + 2.0 * b.Accel * b.Len)
            ' Block is a structure, so the changed copy must be written back into the list or
            ' the pass has no effect.
            _buf(k) = b
        Next

        'Forward pass: an entry speed the previous block cannot reach over its
        'length must be clamped down to what it can actually deliver.
        For k As Integer = 0 To n - 2
            Dim prev As Block = _buf(k)
            Dim cur As Block = _buf(k + 1)
            Dim reach As Double = prev.EntrySq + 2.0 * prev.Accel * prev.Len
            If cur.EntrySq > reach Then
                cur.EntrySq = reach
                ' This is written back for the same reason: Block is a structure.
                _buf(k + 1) = cur
            End If
        Next
    End Sub

    '''<summary>Integrate the oldest buffered block's trapezoid into its line and drop
    '''it; its exit speed is the next block's entry speed.</summary>
    Private Sub ExecuteOldest()
        Dim b As Block = _buf(0)
        ' With no following block, the block ends at rest.
        Dim exitSq As Double = If(_buf.Count > 1, _buf(1).EntrySq, 0.0)
        _dur(b.Line) += TrapezoidSeconds(b.Len, b.Accel, b.EntrySq, b.NomSq, exitSq)
        _buf.RemoveAt(0)
    End Sub

    '''<summary>Full stop: execute every buffered block down to zero speed and forget
    '''the previous direction, so the next move starts from rest.</summary>
    Private Sub Sync()
        ' Replanning first brings the last buffered block down to a zero exit speed before
        ' everything executes.
        Replan()
        While _buf.Count > 0
            ExecuteOldest()
        End While
        ' Forgetting the direction makes the next block's MaxEntrySq zero.
        _havePrev = False
    End Sub

    '''<summary>Time of a block travelling <paramref name="len"/> with entry/nominal/exit
    '''speeds² at acceleration <paramref name="accel"/> (mm/s²): accelerate, optionally
    '''cruise, decelerate — or one triangle when the block is too short to reach
    '''cruise.</summary>
    Private Shared Function TrapezoidSeconds(len As Double, accel As Double, entrySq As Double, nomSq As Double, exitSq As Double) As Double
        If len <= 0.0 Then Return 0.0
        ' The floor avoids a division by zero for a block with no nominal speed.
        Dim nominal As Double = Sqrt(Max(nomSq, 0.000001))
        If accel <= 0.0 OrElse accel = Double.MaxValue Then
            'Unmodelled acceleration: constant speed.
            Return len / nominal
        End If
        ' Entry and exit are clamped to the nominal speed, so a block never runs faster than
        ' its own nominal.
        entrySq = Min(Max(entrySq, 0.0), nomSq)
        exitSq = Min(Max(exitSq, 0.0), nomSq)
        Dim accelLen As Double = (nomSq - entrySq) / (2.0 * accel)
        Dim decelLen As Double = (nomSq - exitSq) / (2.0 * accel)
        Dim entry As Double = Sqrt(entrySq)
        Dim [exit] As Double = Sqrt(exitSq)
        ' Take len 10 mm, accel 250, entry and exit 0, and nominal 50 mm/s (3000 mm/min).
        ' accelLen and decelLen are 5 mm each, so the time is 0.2 + 0.2 + 0 = 0.4 s.
        If accelLen + decelLen <= len Then
            Return (nominal - entry) / accel + (nominal - [exit]) / accel + (len - accelLen - decelLen) / nominal
        End If
        ' The triangle peak is where the acceleration and deceleration distances add up to
        ' len. With len 4 mm and the same values, peak² is 1000, peak is 31.6 mm/s and the
        ' time is 0.253 s.
        Dim peak As Double = Sqrt(Max((2.0 * accel * len + entrySq + exitSq) / 2.0, Max(entrySq, exitSq)))
        Dim secs As Double = Max(0.0, (peak - entry) / accel) + Max(0.0, (peak - [exit]) / accel)
        If Double.IsNaN(secs) OrElse Double.IsInfinity(secs) Then Return len / nominal
        Return secs
    End Function

    Private Structure Block
        Public Line As Integer
        Public Len As Double
        Public Accel As Double    'acceleration limit along the block, mm/s²
        Public NomSq As Double    'nominal speed², (mm/s)²
        Public MaxEntrySq As Double
        Public EntrySq As Double
    End Structure

End Class
