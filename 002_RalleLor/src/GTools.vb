' Reads G-code text for drawing, sizing, time estimates, arc conversion and job restart. Several
' methods cut lines into letter-led words with SplitString, then walk the text once, keeping
' position, G90/G91 mode and modal motion in local variables. Create2DToolPathGraphicsPath builds
' a drawable path, and ConvertArcsToLinesEnhanced turns G2/G3 into G1 chords. GetMaxSizeBounds
' fills a JobParameters whose per-axis spans, probe records and G53 records ComputeReach then
' places on the machine's travel line. GetGCodeStateAtLine replays the file up to a line so
' GetStartupGCode and JobStartUpGcode can write the modes and moves needed to resume there. The
' G68 rotation path keeps its pivot, angle, on/off flag and last X/Y in instance fields shared by
' its helpers, and the last X/Y carries over between calls.
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Text

Public Class GTools
    ' G-code state machine
    Private Const PosStart As Integer = 0
    ''' <summary>
    ''' Axis states used by GetMaxSizeBounds. PosStart (0) means the axis value is still counted
    ''' from wherever the machine stood when the file began, because no absolute move or rezero has
    ''' fixed it yet. PosWork means an absolute move or a G92/G10 L20 line has tied the axis to work
    ''' coordinates.
    ''' </summary>
    Private Const PosWork As Integer = 1
    ''' <summary>
    ''' PosUnknown marks an axis whose position after a probe or G53 move cannot be known from the
    ''' text. FoldSpan and FoldLegacy leave such values out until a later absolute move or rezero
    ''' sets the axis again.
    ''' </summary>
    Private Const PosUnknown As Integer = 2
    ''' <summary>
    ''' Pivot and angle of the G68 rotation path; the angle is in degrees and RotatePoint converts
    ''' it. ProcessG68GCode fills them from its arguments when rotation is forced, otherwise from
    ''' each G68 line it meets.
    ''' </summary>
    Private rotationPoint As PointF
    Private rotationAngle As Double
    Private currentPlane As String
    ''' <summary>
    ''' Last X/Y written by ProcessMovementWithRotation, already rotated; relative moves add to it.
    ''' Because it is an instance field, it carries over from one ProcessG68GCode call to the next.
    ''' </summary>
    Private currentX As Single
    Private currentY As Single
    ''' <summary>
    ''' True while a G68 rotation is in force. ProcessG68GCode sets it to ForceG68 on entry, and
    ''' G68/G69 words switch it only when rotation is not forced.
    ''' </summary>
    Private rotationActive As Boolean = False
    Private currentMode As String = "G90" ' Default to absolute positioning mode

    ''' <summary>
    ''' Strips a ';' or '(' comment tail and cuts the rest into words that each start with a letter
    ''' and run up to the next letter. For example, "G1X10.5 Y-2" gives "G1", "X10.5 " and "Y-2".
    ''' The space stays inside the word, so callers Trim before comparing.
    ''' </summary>
    Public Function SplitString(input As String) As String()
        Dim pattern As String = "[A-Za-z][^A-Za-z]*"
        ' Comments 
        If input.Contains(";") Then
            input = input.Split(";"c)(0)
        End If
        ' The ';' cut runs first, so "G1 X1 (a;b)" becomes "G1 X1 (a", and the '(' cut then leaves
        ' "G1 X1 ". Any code after a closing ')' is dropped together with the comment.
        If input.Contains("(") Then
            input = input.Split("("c)(0)
        End If
        ' See if we need to include an empty string to indicate comment only linesplit
        If input = "" Then
            ' When nothing is left before the comment, as for "" or "(note)", the result is {""},
            ' one empty word, instead of an empty array. Callers testing Length = 0 still see such
            ' a line, and some test for the empty word instead. If spaces remain, as in "  ;note",
            ' the regex finds no word and the result is an empty array.
            Return {""}
        End If

        ' Leading spaces and any text before the first letter are dropped; a line with no letter
        ' at all, such as "123", yields an empty array.
        Dim result() As String = Regex.Matches(input, pattern).Cast(Of Match)().Select(Function(m) m.Value).ToArray()

        Return result
    End Function

    ''' <summary>
    ''' Returns the XY box over every X and Y value met in the text, as (min X, min Y, width,
    ''' height) in G-code units. G90/G91 are tracked so relative words accumulate. A parse error
    ''' anywhere returns an empty RectangleF from the Catch.
    ''' </summary>
    Public Function GetMaxSizeRect(gcode As String) As System.Drawing.RectangleF
        Try
            ' Initialize rectangle extremes and current position
            Dim rectX2 As Single = Single.MinValue ' Maximum right
            Dim rectY2 As Single = Single.MinValue ' Maximum top
            Dim currentX As Single = 0 ' Current X position
            Dim currentY As Single = 0 ' Current Y position
            Dim rectX1 As Single = Single.MaxValue ' Minimum left
            Dim rectY1 As Single = Single.MaxValue ' Minimum bottom
            ' Tracks G90/G91
            Dim absoluteMode As Boolean = True

            ' Split the G-code into lines
            Dim lines As String() = gcode.Split(vbLf)

            ' Lines are split on LF alone, so CRLF text leaves a trailing CR inside the last word.
            ' The mode tests Trim it away, and Single.Parse accepts trailing white space.
            For Each line As String In lines
                ' Split the line into words
                Dim words As String() = SplitString(line.ToUpper())

                ' Continue if line empty
                If words.Length = 0 Then Continue For

                ' Loop through each word
                Dim numWords As Integer = words.Length - 1
                ' Words are read left to right, and mode words take effect for the X/Y words after
                ' them on the same line, e.g. "G91 X5" adds 5 to the current X.
                For i As Integer = 0 To numWords
                    If words(i).Trim() = "G90" Then
                        absoluteMode = True
                    ElseIf words(i).Trim() = "G91" Then
                        absoluteMode = False
                    ElseIf words(i).StartsWith("X") Then
                        ' The invariant culture makes "10.5" parse with a dot whatever the system
                        ' locale. Each axis word widens the box at once: starting at 0, "G91 X5
                        ' X5" moves to 5 and then 10, leaving the right edge at 10.
                        Dim x As Single = Single.Parse(words(i).Substring(1), Globalization.CultureInfo.InvariantCulture)
                        If absoluteMode Then
                            currentX = x
                        Else
                            currentX += x
                        End If
                        rectX2 = Math.Max(rectX2, currentX)
                        rectX1 = Math.Min(rectX1, currentX)
                    ElseIf words(i).StartsWith("Y") Then
                        Dim y As Single = Single.Parse(words(i).Substring(1), Globalization.CultureInfo.InvariantCulture)
                        If absoluteMode Then
                            currentY = y
                        Else
                            currentY += y
                        End If
                        rectY2 = Math.Max(rectY2, currentY)
                        rectY1 = Math.Min(rectY1, currentY)
                        ' The following are simplified handling of movement commands
                    ElseIf words(0) = "G0" OrElse words(0) = "G1" Then
                        ' Re-adds the current point for other words, such as F, on a line whose
                        ' first word is G0 or G1. The comparison is made against the untrimmed
                        ' first word from SplitString.
                        rectX2 = Math.Max(rectX2, currentX)
                        rectY2 = Math.Max(rectY2, currentY)
                        rectX1 = Math.Min(rectX1, currentX)
                        rectY1 = Math.Min(rectY1, currentY)
                    ElseIf words(0) = "G2" OrElse words(0) = "G3" Then
                        ' Handling arcs is more complex, involving trigonometry or decomposing into linear segments
                        ' For simplicity, let's assume endpoints within the rectangle for this example
                        Dim centerX As Single = 0, centerY As Single = 0
                        For j As Integer = 1 To words.Length - 1
                            If words(j).StartsWith("X") Then
                                Dim x As Single = Single.Parse(words(j).Substring(1))
                                If absoluteMode Then
                                    currentX = x
                                Else
                                    currentX += x
                                End If
                            ElseIf words(j).StartsWith("Y") Then
                                Dim y As Single = Single.Parse(words(j).Substring(1))
                                If absoluteMode Then
                                    currentY = y
                                Else
                                    currentY += y
                                End If
                            ElseIf words(j).StartsWith("I") Then
                                centerX = Single.Parse(words(j).Substring(1))
                            ElseIf words(j).StartsWith("J") Then
                                centerY = Single.Parse(words(j).Substring(1))
                            End If
                        Next
                        ' For arcs, rotate the end positions
                        If words(0) = "G2" Then
                            currentX += centerX
                        ElseIf words(0) = "G3" Then
                            currentX -= centerX
                        End If
                        rectX2 = Math.Max(rectX2, currentX)
                        If words(0) = "G2" Then
                            currentY += centerY
                        ElseIf words(0) = "G3" Then
                            currentY -= centerY
                        End If
                        rectY2 = Math.Max(rectY2, currentY)
                    End If
                Next
            Next

            ' Calculate width and height of the rectangle
            Return New System.Drawing.RectangleF(rectX1, rectY1, rectX2 - rectX1, rectY2 - rectY1)
        Catch
            ' Error
            Return New System.Drawing.RectangleF()
        End Try
    End Function
    ''' <summary>
    ''' Builds a GraphicsPath of the XY tool path for drawing. G0/G1 become straight segments, and
    ''' G2/G3 become arcs whose centre comes from I/J offsets or an R radius. An arc that cannot be
    ''' resolved is drawn as a straight line to its end point. Motion is modal through lastMotion,
    ''' so a line with only coordinates repeats the previous G0–G3. Coordinates stay in G-code units
    ''' and Y is not flipped.
    ''' </summary>
    Public Function Create2DToolPathGraphicsPath(ByVal gcodeLines As List(Of String)) As Drawing2D.GraphicsPath
        Try
            Dim path As New Drawing2D.GraphicsPath()

            ' start is where the previous line ended and end is this line's target; both carry
            ' over between lines and begin at the origin.
            Dim startX As Double = 0.0
            Dim startY As Double = 0.0
            Dim endX As Double = 0.0
            Dim endY As Double = 0.0
            ' absoluteMode and lastMotion are modal across lines, so "G91" on one line makes every
            ' later X/Y relative until a G90 appears.
            Dim absoluteMode As Boolean = True
            Dim lastMotion As String = ""

            For Each rawLine As String In gcodeLines
                Dim line = rawLine.Trim().ToUpper()
                ' Whole-line comments are skipped here; SplitString also cuts trailing ';' and '('
                ' comments from the rest of the line.
                If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("(") OrElse line.StartsWith(";") Then
                    Continue For
                End If

                ' Words are trimmed because SplitString leaves the spaces between words attached
                ' to the word before them.
                Dim words = SplitString(line).Select(Function(w) w.Trim()).ToArray()
                If words Is Nothing OrElse words.Length = 0 Then
                    Continue For
                End If

                Dim motion As String = ""
                Dim arcI As Double = 0
                Dim arcJ As Double = 0
                Dim arcR As Double = Double.NaN

                Dim hasArcI As Boolean = False
                Dim hasArcJ As Boolean = False
                Dim hasArcR As Boolean = False

                ' The target starts as the current point, so an axis not named on the line keeps
                ' its value: after (0,5), "X10" ends at (10,5).
                endX = startX
                endY = startY

                ' Words are read in order, so a G90/G91 on the line changes how the coordinate
                ' words after it are read.
                For Each word In words
                    If word = "G90" Then
                        absoluteMode = True
                    ElseIf word = "G91" Then
                        absoluteMode = False
                    ElseIf Regex.IsMatch(word, "^G0?[0-3]$") Then
                        ' The regex accepts G0–G3 and G00–G03 but not G38 or G17. Taking the last
                        ' digit turns "G02" into "G2", so later comparisons need only the short
                        ' form.
                        motion = "G" & word.Substring(word.Length - 1)
                    ElseIf word.StartsWith("X") Then
                        Dim x = Double.Parse(word.Substring(1), Globalization.CultureInfo.InvariantCulture)
                        If absoluteMode Then endX = x Else endX += x
                    ElseIf word.StartsWith("Y") Then
                        Dim y = Double.Parse(word.Substring(1), Globalization.CultureInfo.InvariantCulture)
                        If absoluteMode Then endY = y Else endY += y
                    ElseIf word.StartsWith("I") Then
                        arcI = Double.Parse(word.Substring(1), Globalization.CultureInfo.InvariantCulture)
                        hasArcI = True
                    ElseIf word.StartsWith("J") Then
                        arcJ = Double.Parse(word.Substring(1), Globalization.CultureInfo.InvariantCulture)
                        hasArcJ = True
                    ElseIf word.StartsWith("R") Then
                        arcR = Double.Parse(word.Substring(1), Globalization.CultureInfo.InvariantCulture)
                        hasArcR = True
                    End If
                Next

                ' A line without a motion word repeats the last one, so a bare "X20 Y5" after a G1
                ' is drawn as a line.
                If motion <> "" Then
                    lastMotion = motion
                End If

                ' Before the first motion word, lines are skipped without updating startX/startY,
                ' so their coordinates never become a start point.
                If lastMotion = "" Then
                    Continue For
                End If

                ' Rapid and feed moves are both drawn as plain segments. A move of zero length
                ' adds nothing, so Z-only or F-only lines leave the path unchanged but still pass
                ' their end point on.
                If lastMotion = "G0" OrElse lastMotion = "G1" Then
                    If startX <> endX OrElse startY <> endY Then
                        path.AddLine(CSng(startX), CSng(startY), CSng(endX), CSng(endY))
                    End If
                    startX = endX
                    startY = endY
                    Continue For
                End If

                If lastMotion <> "G2" AndAlso lastMotion <> "G3" Then
                    startX = endX
                    startY = endY
                    Continue For
                End If

                ' The centre comes from I/J when either is present, else from R. A line with
                ' neither cannot form an arc and is drawn as a straight line below.
                Dim hasValidArc As Boolean = True
                Dim centerX As Double
                Dim centerY As Double
                Dim radius As Double

                If hasArcI OrElse hasArcJ Then
                    centerX = startX + arcI
                    centerY = startY + arcJ
                    radius = Math.Sqrt(arcI * arcI + arcJ * arcJ)
                ElseIf hasArcR Then
                    ' With R, the centre lies on the perpendicular bisector of the chord from
                    ' start to end, and the steps below place it there.
                    Dim dx = endX - startX
                    Dim dy = endY - startY
                    Dim chord = Math.Sqrt(dx * dx + dy * dy)

                    ' A zero chord (start equals end) gives no bisector, so an R arc back to its
                    ' own start falls back to a line.
                    If chord <= 0 Then
                        hasValidArc = False
                    End If

                    ' Only the magnitude of R is used here, so a negative R picks the same centre
                    ' as a positive one.
                    Dim absR = Math.Abs(arcR)
                    ' A radius shorter than half the chord cannot reach both ends, so it falls
                    ' back to a line. The 1e-9 slack lets an R of exactly half the chord through,
                    ' and the Math.Max in h absorbs the rounding.
                    If hasValidArc AndAlso absR < (chord / 2) - 0.000000001 Then
                        hasValidArc = False
                    End If

                    If hasValidArc Then
                        ' h is the distance from the chord midpoint to the centre: a chord of 6
                        ' with R5 gives h = sqrt(25 − 9) = 4.
                        Dim mx As Double = (startX + endX) / 2
                        Dim my As Double = (startY + endY) / 2
                        Dim h As Double = Math.Sqrt(Math.Max(0, (absR * absR) - ((chord * chord) / 4)))
                        ' (nx, ny) is the unit normal turned 90° counter-clockwise from the chord.
                        ' From (0,0) to (6,0) with R5, G3 puts the centre at (3,4) and G2 at
                        ' (3,−4).
                        Dim nx As Double = (-dy) / chord
                        Dim ny As Double = dx / chord
                        Dim sign As Double = 1
                        If lastMotion = "G2" Then sign = -1

                        centerX = mx + (nx * h * sign)
                        centerY = my + (ny * h * sign)
                        radius = absR
                    End If
                Else
                    hasValidArc = False
                End If

                ' An arc is drawn as its chord when it could not be resolved or its radius is not
                ' finite or at most 1e-6. The path still reaches the end point, so later moves
                ' start in the right place.
                If Not hasValidArc OrElse Not IsFinite(radius) OrElse radius <= 0.000001 Then
                    If startX <> endX OrElse startY <> endY Then
                        path.AddLine(CSng(startX), CSng(startY), CSng(endX), CSng(endY))
                    End If
                    startX = endX
                    startY = endY
                    Continue For
                End If

                ' Angles come from Atan2 in radians and are turned into degrees because
                ' GraphicsPath.AddArc takes degrees.
                Dim startAngle As Double = Math.Atan2(startY - centerY, startX - centerX)
                Dim endAngle As Double = Math.Atan2(endY - centerY, endX - centerX)
                Dim startAngleDeg As Double = RadiansToDegrees(startAngle)
                Dim sweepAngle As Double = RadiansToDegrees(endAngle) - startAngleDeg

                ' G2 must sweep negative and G3 positive. A start at 90° and an end at 0° give −90
                ' for G2, while G3 adds 360 to get 270. Equal start and end angles become −360 for
                ' G2 or +360 for G3.
                If lastMotion = "G2" AndAlso sweepAngle >= 0 Then
                    sweepAngle -= 360
                End If
                If lastMotion = "G3" AndAlso sweepAngle <= 0 Then
                    sweepAngle += 360
                End If

                ' Two tests mark a whole circle: a sweep within 0.001° of ±360, or end points
                ' within 1e-6 of each other on a line that has a centre word.
                Dim isCompleteCircle As Boolean = Math.Abs(Math.Abs(sweepAngle) - 360) < 0.001 OrElse
                                                  (NearlyEqual(startX, endX) AndAlso NearlyEqual(startY, endY) AndAlso (hasArcI OrElse hasArcJ OrElse hasArcR))

                ' AddArc takes the bounding square of the circle, so its corner is the centre
                ' minus the radius and its side is the diameter.
                Dim bx = centerX - radius
                Dim by = centerY - radius
                Dim diameter = radius * 2

                ' A whole circle is added as two 180° arcs in the direction of G2 or G3, the
                ' second starting at the angle where the first ends.
                If isCompleteCircle Then
                    Dim fullSweep As Single = If(lastMotion = "G2", -180.0F, 180.0F)
                    path.AddArc(CSng(bx), CSng(by), CSng(diameter), CSng(diameter), CSng(startAngleDeg), fullSweep)
                    path.AddArc(CSng(bx), CSng(by), CSng(diameter), CSng(diameter), CSng(startAngleDeg + fullSweep), fullSweep)
                ElseIf Not IsFinite(bx) OrElse Not IsFinite(by) OrElse Not IsFinite(diameter) OrElse Not IsFinite(startAngleDeg) OrElse Not IsFinite(sweepAngle) OrElse Math.Abs(sweepAngle) < 0.000001 OrElse diameter <= 0 Then
                    path.AddLine(CSng(startX), CSng(startY), CSng(endX), CSng(endY))
                Else
                    ' The normal case: one arc from the start angle over the signed sweep, with
                    ' every value narrowed to Single for GDI+.
                    path.AddArc(CSng(bx), CSng(by), CSng(diameter), CSng(diameter), CSng(startAngleDeg), CSng(sweepAngle))
                End If

                startX = endX
                startY = endY
            Next

            Return path
        Catch ex As Exception
            ' Any exception, such as a coordinate that Double.Parse rejects, shows a message box
            ' and returns an empty path, so the caller gets a GraphicsPath either way.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Create2DToolPathGraphicsPath error")
            Return New Drawing2D.GraphicsPath()
        End Try
    End Function
    ''' <summary>
    ''' Used for the AddArc angles, which are in degrees; π radians gives 180.
    ''' </summary>
    Private Function RadiansToDegrees(rad As Double) As Double
        Return rad * (180.0 / Math.PI)
    End Function

    ''' <summary>
    ''' Absolute tolerance, 1e-6 unless given; used for the full-circle end point test.
    ''' </summary>
    Private Function NearlyEqual(a As Double, b As Double, Optional eps As Double = 0.000001) As Boolean
        Return Math.Abs(a - b) <= eps
    End Function

    ''' <summary>
    ''' True for ordinary numbers. NaN and ±Infinity can come from a degenerate arc and are kept
    ''' away from AddArc.
    ''' </summary>
    Private Function IsFinite(d As Double) As Boolean
        Return Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d)
    End Function

    ''' <summary>
    ''' Replaces each line whose first word is exactly G2 or G3 with G1 points spaced along the arc
    ''' at segmentsPerMM points per unit of arc length, taking the centre from I/J only. Other
    ''' non-blank lines are copied upper-cased and trimmed, and blank lines are dropped.
    ''' </summary>
    Public Function ConvertArcsToLines(gcodeLines As List(Of String), segmentsPerMM As Double) As List(Of String)
        ' Better than nothing, no need to call anymore. Use ConvertArcsToLinesEnhanced instead.
        Dim result As New List(Of String)
        Dim absoluteMode As Boolean = True
        ' lastX/lastY is the end of the previous move and the start of the next arc; it begins at
        ' the origin.
        Dim lastX As Double = 0.0, lastY As Double = 0.0

        For Each line In gcodeLines
            Dim trimmed = line.Trim().ToUpper()
            If String.IsNullOrWhiteSpace(trimmed) Then Continue For

            Dim words = SplitString(trimmed)
            If words.Length = 0 Then Continue For

            ' Only the first word is tested for commands, so a "G2" after another word, or one
            ' written as "G02", passes through unconverted.
            Dim cmd As String = words(0).Trim()
            If cmd = "G90" Then
                absoluteMode = True
                result.Add(trimmed) : Continue For
            ElseIf cmd = "G91" Then
                absoluteMode = False
                result.Add(trimmed) : Continue For
            End If

            ' Axes not named on the line keep the previous end, and relative values add to it.
            Dim endX As Double = lastX, endY As Double = lastY
            Dim centerOffsetX As Double = 0.0, centerOffsetY As Double = 0.0
            Dim hasX As Boolean = False, hasY As Boolean = False
            For Each w In words
                If w.StartsWith("X") Then
                    Dim vx As Double = Double.Parse(w.Substring(1), Globalization.CultureInfo.InvariantCulture)
                    If absoluteMode Then endX = vx Else endX += vx
                    hasX = True
                ElseIf w.StartsWith("Y") Then
                    Dim vy As Double = Double.Parse(w.Substring(1), Globalization.CultureInfo.InvariantCulture)
                    If absoluteMode Then endY = vy Else endY += vy
                    hasY = True
                ElseIf w.StartsWith("I") Then
                    centerOffsetX = Double.Parse(w.Substring(1), Globalization.CultureInfo.InvariantCulture)
                ElseIf w.StartsWith("J") Then
                    centerOffsetY = Double.Parse(w.Substring(1), Globalization.CultureInfo.InvariantCulture)
                End If
            Next

            If cmd = "G2" OrElse cmd = "G3" Then
                ' Compute arc endpoints based on center offset
                Dim centerX As Double = lastX + centerOffsetX
                Dim centerY As Double = lastY + centerOffsetY
                Dim radius As Double = Math.Sqrt(centerOffsetX * centerOffsetX + centerOffsetY * centerOffsetY)
                Dim startAngle As Double = Math.Atan2(lastY - centerY, lastX - centerX)
                Dim endAngle As Double = Math.Atan2(endY - centerY, endX - centerX) - startAngle
                ' endAngle here holds the signed sweep, forced negative for G2 and positive for
                ' G3, so equal start and end angles become a full turn.
                If cmd = "G2" Then
                    If endAngle >= 0 Then endAngle -= 2 * Math.PI
                Else
                    If endAngle <= 0 Then endAngle += 2 * Math.PI
                End If
                Dim arcLength As Double = Math.Abs(endAngle * radius)
                ' Example: radius 5 and a quarter turn give an arc length of 7.85; at 2 points per
                ' unit that rounds to 16 segments. Math.Max keeps at least one segment when the
                ' product rounds to 0.
                Dim segCount As Integer = Math.Max(1, CInt(Math.Round(arcLength * segmentsPerMM)))
                Dim angleStep As Double = endAngle / segCount

                ' Points are taken at the end of each step, from the first step to the last,
                ' because the start is already where the previous move ended.
                For i = 1 To segCount
                    Dim theta As Double = startAngle + i * angleStep
                    Dim px As Double = centerX + radius * Math.Cos(theta)
                    Dim py As Double = centerY + radius * Math.Sin(theta)
                    ' The last point is computed from the angle rather than copied from X/Y, and
                    ' is written with at most three decimals. F, Z and any other words of the arc
                    ' line are not carried over.
                    result.Add(FormattableString.Invariant($"G1 X{px:0.###} Y{py:0.###}"))
                Next
                lastX = endX : lastY = endY

            Else
                ' Non-arc lines are copied, and the position moves only for the axes the line
                ' names.
                result.Add(trimmed)
                If hasX Then lastX = endX
                If hasY Then lastY = endY
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rewrites G2/G3 moves into G1 chord lines whose sag from the true arc stays within
    ''' chordTolerance (0.01 when 0 or less), with no chord spanning more than 22.5°. Z is carried
    ''' linearly for helices, and F goes on the first chord. Every other line, comments and blanks
    ''' included, is passed through in its original text. X/Y/Z/F and G90/G91 are tracked throughout
    ''' so each arc starts from the right point.
    ''' </summary>
    Public Function ConvertArcsToLinesEnhanced(gcodeLines As List(Of String), chordTolerance As Double) As List(Of String)
        ' Chords never span more than this angle, even for large tolerances or small radii.
        Const maxArcStep As Double = 0.39269908169872414 ' Max 22.5 degrees per segment (in radians)
        Const defaultChordTolerance As Double = 0.01 ' 0.01mm default chord tolerance
        Dim result As New List(Of String)()
        Dim absoluteMode As Boolean = True ' Default to absolute mode (G90)

        Dim lastX As Double = 0.0
        Dim lastY As Double = 0.0
        Dim lastZ As Double = 0.0
        Dim lastF As Double = 0.0
        Dim lastMotion As String = ""
        Dim invariantCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        For Each rawLine In gcodeLines
            Dim trimmed = rawLine.Trim()
            ' Blank, comment and '%' lines are copied in their original form, so only arc lines
            ' can change in the output.
            If String.IsNullOrWhiteSpace(trimmed) OrElse trimmed.StartsWith("(") OrElse trimmed.StartsWith(";") OrElse trimmed.StartsWith("%") Then
                result.Add(rawLine) : Continue For
            End If

            Dim line = trimmed.ToUpper()
            Dim words = SplitString(line)
            ' {""} from SplitString marks a line whose content was all comment once stripped.
            If words.Length = 0 OrElse (words.Length = 1 AndAlso words(0) = "") Then
                result.Add(rawLine) : Continue For
            End If

            Dim motion As String = ""
            ' Each line starts from the previous end point; only axes present on the line change
            ' it.
            Dim endX = lastX, endY = lastY, endZ = lastZ
            Dim offI = 0.0, offJ = 0.0, offR = 0.0
            Dim hasX = False, hasY = False, hasZ = False, hasR = False, hasF = False
            Dim otherGWord As Boolean = False
            Dim arcHasOffset As Boolean = False
            ' newF starts as the last known feed, so an arc line without F still writes the
            ' previous feed on its first chord.
            Dim newF = lastF

            ' Words are read in order, so a G90/G91 on the line applies to the coordinate words
            ' after it.
            For Each word In words
                Dim token = word.Trim()
                If token = "G90" Then
                    absoluteMode = True
                ElseIf token = "G91" Then
                    absoluteMode = False
                ElseIf token = "G0" OrElse token = "G00" Then
                    motion = "G0"
                ElseIf token = "G1" OrElse token = "G01" Then
                    motion = "G1"
                ElseIf token = "G2" OrElse token = "G02" Then
                    motion = "G2"
                ElseIf token = "G3" OrElse token = "G03" Then
                    motion = "G3"
                ElseIf token.StartsWith("G") AndAlso token.Length > 1 Then
                    ' Some other G command we don't handle
                    otherGWord = True
                Else
                    ' Check all words, in case post w/o gcodes in line or only change one etc.
                    If token.StartsWith("X") Then
                        ' Each parse is guarded on its own, so a malformed word is ignored and the
                        ' rest of the line still counts. Relative values add to the previous
                        ' line's end, lastX, not to an earlier word on the same line.
                        Try
                            Dim v = Double.Parse(token.Substring(1), invariantCulture)
                            If absoluteMode Then endX = v Else endX = lastX + v
                            hasX = True
                        Catch : End Try
                    ElseIf token.StartsWith("Y") Then
                        Try
                            Dim v = Double.Parse(token.Substring(1), invariantCulture)
                            If absoluteMode Then endY = v Else endY = lastY + v
                            hasY = True
                        Catch : End Try
                    ElseIf token.StartsWith("Z") Then
                        Try
                            Dim v = Double.Parse(token.Substring(1), invariantCulture)
                            If absoluteMode Then endZ = v Else endZ = lastZ + v
                            hasZ = True
                        Catch : End Try
                    ElseIf token.StartsWith("I") Then
                        Try
                            offI = Double.Parse(token.Substring(1), invariantCulture)
                            arcHasOffset = True
                        Catch : End Try
                    ElseIf token.StartsWith("J") Then
                        Try
                            offJ = Double.Parse(token.Substring(1), invariantCulture)
                            arcHasOffset = True
                        Catch : End Try
                    ElseIf token.StartsWith("R") AndAlso Not token.StartsWith("RET") Then
                        ' RET?? is unsupported, currently ignored
                        Try
                            ' Words starting with RET are left out above so they are not read as
                            ' an R radius.
                            offR = Double.Parse(token.Substring(1), invariantCulture)
                            hasR = True
                        Catch : End Try
                    ElseIf token.StartsWith("F") Then
                        Try
                            ' F is only noted here. It reaches the output on the first chord of an
                            ' arc, while other lines keep their own text.
                            newF = Double.Parse(token.Substring(1), invariantCulture)
                            hasF = True
                        Catch : End Try
                    End If
                End If
            Next

            ' lastMotion is modal: it changes only when a line names G0–G3.
            If motion <> "" Then
                lastMotion = motion
            End If

            Dim currentMotion = motion
            ' A line with coordinates but no motion word reuses the last G0-G3. A line with some
            ' other G word (otherGWord) and no motion word is copied as is, so it is never split as an
            ' arc.
            If currentMotion = "" AndAlso Not otherGWord Then
                ' No G code on line, Z move only or something like that.
                If hasX OrElse hasY OrElse hasZ OrElse arcHasOffset OrElse hasR Then
                    currentMotion = lastMotion
                End If
            End If

            ' Only arcs are rewritten; G0, G1 and lines left without a motion are copied through
            ' in the Else branch.
            If currentMotion = "G2" OrElse currentMotion = "G3" Then
                ' Arcs need to be split into segments here
                Dim centerX As Double, centerY As Double, radius As Double

                ' R wins over I/J when both are on the line.
                If hasR Then
                    ' R format requires endpoints
                    Dim dx As Double = endX - lastX
                    Dim dy As Double = endY - lastY
                    Dim chordLength As Double = Math.Sqrt(dx * dx + dy * dy)
                    If chordLength <= 0 Then
                        ' Unlikely, but in case worthless line
                        result.Add(rawLine) : Continue For
                    End If
                    ' h is the distance from the chord midpoint to the centre, from r² = h² +
                    ' (c/2)². From (0,0) to (10,0) with R5, h is 0 and the centre is the midpoint
                    ' (5,0). Math.Max stops a negative root when R is shorter than half the chord.
                    Dim h As Double = Math.Sqrt(Math.Max(0, offR * offR - (chordLength / 2.0) * (chordLength / 2.0)))
                    Dim midX As Double = (lastX + endX) / 2.0
                    Dim midY As Double = (lastY + endY) / 2.0
                    ' The centre goes to the left of the travel direction for G3 and to the right
                    ' for G2, which gives the arc shorter than a half circle.
                    Dim sign As Integer = If(currentMotion = "G2", -1, 1)
                    ' A negative R moves the centre to the other side, which yields the arc longer
                    ' than a half circle.
                    If offR < 0 Then sign = -sign ' Handle minus R radius
                    centerX = midX + sign * h * (-dy / chordLength)
                    centerY = midY + sign * h * (dx / chordLength)
                    radius = Math.Abs(offR)
                Else
                    ' Use I,J as center offset
                    centerX = lastX + offI
                    ' I/J are offsets from the start point, so the radius is their length. A line
                    ' with neither has offsets of 0 and is caught by the radius test below.
                    centerY = lastY + offJ
                    radius = Math.Sqrt(offI * offI + offJ * offJ)
                End If

                ' Arcs with a radius under 1e-4 are copied as written instead of being split, but
                ' the position and feed still advance to the line's end point.
                If radius < 0.0001 Then
                    ' Tiny arc, probably worthless
                    result.Add(rawLine)
                    lastX = endX
                    lastY = endY
                    lastZ = endZ
                    If hasF Then lastF = newF
                    Continue For
                End If

                ' Calculate start and end angle using our center
                Dim startAngle As Double = Math.Atan2(lastY - centerY, lastX - centerX)
                ' From here on endAngle holds the signed sweep from start to end, not an absolute
                ' angle.
                Dim endAngle As Double = Math.Atan2(endY - centerY, endX - centerX) - startAngle
                ' Normalize angle for G2/G3 direction
                If currentMotion = "G2" Then ' Clockwise
                    ' The sweep is forced negative for G2 and positive for G3: a start at 90° and
                    ' an end at 0° give −π/2 for G2 and 3π/2 for G3.
                    If endAngle >= 0 Then endAngle -= 2 * Math.PI
                Else ' G3 Counterclockwise
                    If endAngle <= 0 Then endAngle += 2 * Math.PI
                End If

                ' dist is the straight distance between start and end, used to spot a full circle.
                Dim dist = Math.Sqrt((endX - lastX) * (endX - lastX) + (endY - lastY) * (endY - lastY))
                ' Without X or Y the end equals the start, and an I/J arc ending where it started
                ' also sweeps a whole turn. An R arc with a zero chord was already copied above.
                If Not (hasX OrElse hasY) OrElse (Not hasR AndAlso dist < 0.000001) Then
                    ' Assume full circle
                    endAngle = If(currentMotion = "G2", -2 * Math.PI, 2 * Math.PI)
                End If

                ' A tolerance of 0 or less falls back to 0.01.
                Dim maxConv As Double = chordTolerance
                If maxConv <= 0 Then maxConv = defaultChordTolerance

                ' Relative deviation allowed for this radius
                Dim relativeDeviation = Math.Min(1.0, maxConv / radius)
                ' Segment angle so the chord stays within the tolerance
                Dim maxSegAngle As Double = 2.0 * Math.Acos(1.0 - (relativeDeviation))
                ' maxSegAngle above comes from the sag of a chord over angle θ on radius r, which
                ' is r(1 − cos(θ/2)), so θ = 2·acos(1 − tol/r). With tol 0.01 this is about 5.1°
                ' for r 10 and 16.2° for r 1. Larger values are clamped here. Min(1.0) keeps the
                ' acos argument at 0 or more when tol exceeds r.
                If maxSegAngle > maxArcStep Then
                    maxSegAngle = maxArcStep ' Clamp to max 22.5 degrees
                End If
                ' The sweep is split into equal steps no larger than maxSegAngle: a 90° arc with a
                ' 5.1° limit needs ceil(17.6) = 18 chords of 5° each.
                Dim segCount As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(endAngle) / maxSegAngle)))
                ' The cap bounds the output size for huge radii or tiny tolerances; past it the
                ' chords exceed the tolerance.
                If segCount > 5000 Then segCount = 5000 ' Safety limit
                Dim angleStep As Double = endAngle / segCount
                ' Z changes linearly over the chords, which turns a G2/G3 with a Z word into a
                ' helix of short G1 moves.
                Dim deltaZ = endZ - lastZ

                For i As Integer = 1 To segCount
                    Dim segX As Double
                    Dim segY As Double
                    ' The last chord takes the exact written end point, so rounding in the angle
                    ' steps cannot shift where the next move starts. A full circle without X/Y
                    ' uses the computed point instead.
                    If i = segCount Then
                        ' Our last arc needs to be the exact destination point
                        If hasX OrElse hasY Then
                            segX = endX
                            segY = endY
                            ' The GoTo skips the angle calculation for the snapped end point.
                            GoTo continueArc
                        End If
                    End If
                    ' Default calc of next arc segment
                    Dim currentAngle As Double = startAngle + i * angleStep
                    segX = centerX + radius * Math.Cos(currentAngle)
                    segY = centerY + radius * Math.Sin(currentAngle)

continueArc:
                    ' Example: Z from 0 to −1 over 4 chords gives −0.25, −0.5, −0.75 and −1.
                    Dim segZtarget = lastZ + deltaZ * (i / segCount)
                    ' Add the G1 line at target location, F only on first seg
                    Dim lineCmd As String = "G1 X" & segX.ToString("0.####", invariantCulture) _
                                        & " Y" & segY.ToString("0.####", invariantCulture)
                    ' Z is written when the arc line named Z or the arc changes Z; a flat arc in a
                    ' file without Z words gets no Z.
                    If hasZ OrElse Math.Abs(deltaZ) > 0.0001 Then
                        lineCmd &= " Z" & segZtarget.ToString("0.####", invariantCulture)
                    End If
                    ' Feed is modal, so it is written only on the first chord. It is left out
                    ' while the known feed is not positive.
                    If newF > 0.0 AndAlso i = 1 Then
                        lineCmd &= " F" & newF.ToString("0.###", invariantCulture)
                    End If
                    result.Add(lineCmd)
                Next
                ' Arc finished
                lastX = endX
                ' After an arc the position is the end point for every axis, since endX/endY/endZ
                ' already default to the start for missing words.
                lastY = endY
                lastZ = endZ
                If hasF Then lastF = newF
            Else
                ' Add any line that is not an arc exactly as is, possible modes and state change here if needed
                result.Add(rawLine)
                ' Other lines are copied unchanged; only the axes they name move the tracked
                ' position, and the feed is kept for later arcs.
                If hasX Then lastX = endX
                If hasY Then lastY = endY
                If hasZ Then lastZ = endZ
                If hasF Then lastF = newF
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reports whether any word on any line is G2, G02, G3 or G03, stopping at the first one found.
    ''' SplitString strips comments, so an arc code inside a comment does not count.
    ''' </summary>
    Public Function ContainsArcs(gcodeLines As List(Of String)) As Boolean
        For Each line In gcodeLines
            Dim trimmed = line.Trim().ToUpper()
            Dim words = SplitString(trimmed)
            For Each word In words
                Dim token = word.Trim()
                If token = "G2" OrElse token = "G02" OrElse token = "G3" OrElse token = "G03" Then
                    Return True ' We found at least one arc
                End If
            Next
        Next
        Return False ' No G02/3 or 2/3 found
    End Function

    ''' <summary>
    ''' Per-axis totals for G38 probes, gathered by GetMaxSizeBounds through RecordProbe. It holds
    ''' the number of probes, the longest single travel and its line, and min/max probe targets.
    ''' Targets are split into those counted from the start position (Rel) and those in work
    ''' coordinates (Abs).
    ''' </summary>
    Public Class ProbeAxisInfo  ' One axis worth of probe info
        Public AbsCount As Integer     ' G31 G90 Count of probes (absolute axis)
        Public AbsMax As Single
        Public AbsMin As Single
        ''' <summary>
        ''' Count includes every probe on the axis, also those whose position could not be placed in
        ''' either span.
        ''' </summary>
        Public Count As Integer        ' All probes count
        Public FirstLine As Integer
        Public MaxTravel As Single     ' Max probe travel find
        Public MaxTravelLine As Integer
        Public RelCount As Integer     ' G31 G91 count (relative moves)
        Public RelMax As Single
        Public RelMin As Single
        Public Rezeroed As Boolean

        ''' <summary>
        ''' FirstLine is set only by the first call. MaxTravel starts at 0, so a zero travel never
        ''' sets MaxTravelLine.
        ''' </summary>
        Friend Sub AddTravel(ByVal travel As Single, ByVal line As Integer)
            If Count = 0 Then
                FirstLine = line
            End If
            Count += 1
            If travel > MaxTravel Then
                MaxTravel = travel
                MaxTravelLine = line
            End If
        End Sub

        ''' <summary>
        ''' The first value seeds both Min and Max, so the default 0 never widens the span. AddAbs,
        ''' PosSpan.Add and MachineMoveInfo.Add follow the same pattern.
        ''' </summary>
        Friend Sub AddRel(ByVal target As Single)
            If RelCount = 0 Then
                RelMin = target
                RelMax = target
            Else
                RelMin = System.Math.Min(RelMin, target)
                RelMax = System.Math.Max(RelMax, target)
            End If
            RelCount += 1
        End Sub

        Friend Sub AddAbs(ByVal target As Single)
            If AbsCount = 0 Then
                AbsMin = target
                AbsMax = target
            Else
                AbsMin = System.Math.Min(AbsMin, target)
                AbsMax = System.Math.Max(AbsMax, target)
            End If
            AbsCount += 1
        End Sub
    End Class


    ''' <summary>
    ''' Running min/max of one axis in one coordinate frame, filled through FoldSpan. While Count is
    ''' 0, Min and Max are just their defaults and carry no position.
    ''' </summary>
    Public Class PosSpan ' Zero min span in work or start coords. All the moves we can find.
        Public Count As Integer
        Public Min As Single
        Public Max As Single

        Friend Sub Add(ByVal v As Single)
            If Count = 0 Then
                Min = v
                Max = v
            Else
                Min = System.Math.Min(Min, v)
                Max = System.Math.Max(Max, v)
            End If
            Count += 1
        End Sub
    End Class

    ' Span: a [min,max] interval on a number line, in MACHINE coords (absolute)
    Public Class ReachSpan
        ''' <summary>
        ''' Has plays the role of a count: false means Low and High are unset.
        ''' </summary>
        Public Has As Boolean
        Public Low As Double
        Public High As Double
        ''' <summary>
        ''' Accepts values in any order, so one span can be built from both ends of several sources.
        ''' </summary>
        Public Sub Add(ByVal v As Double)
            If Not Has Then
                Low = v
                High = v
                Has = True
            Else
                Low = System.Math.Min(Low, v)
                High = System.Math.Max(High, v)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Result of ComputeReach for one axis: the machine travel window, work zero and current
    ''' position, plus job, probe and G53 spans, all in machine coordinates so they can be compared
    ''' directly.
    ''' </summary>
    Public Class AxisReach
        ' Ruler
        Public TravelLo As Double
        ''' <summary>
        ''' TravelLo..TravelHi is the machine travel window set by ComputeReach: 0..max when the
        ''' axis homes negative, otherwise −max..0.
        ''' </summary>
        Public TravelHi As Double
        Public WorkZero As Double
        ''' <summary>
        ''' WorkZero is the machine coordinate of work 0, and Now is the current machine position,
        ''' both on the same line as the spans below.
        ''' </summary>
        Public Now As Double

        ' Rows (all MACHINE coords)
        Public Job As New ReachSpan                     ' SU + CUT
        Public JobUsesWorkZero As Boolean               ' SU used work-zero seed
        Public Probe As New ReachSpan                   ' probe placements, all types
        Public ProbeRel As New ReachSpan                ' sub-probes (for light)
        Public ProbeAbs As New ReachSpan                ' sub-probes
        Public ProbeFromNow As Boolean                  ' call out broken relative chain
        Public ProbeFirstLine As Integer
        Public ProbeCount As Integer
        Public ProbeTravel As Double
        Public ProbeLine As Integer
        ''' <summary>
        ''' Number of probes that landed in neither ProbeRel nor ProbeAbs, never below 0.
        ''' </summary>
        Public ProbeUnplaced As Integer                 ' absent seed → unplaced
        Public ProbeRezeroed As Boolean                 ' value desc for ProbeY
        Public Machine As New ReachSpan                 ' G53 span
        Public MachineLine As Integer
    End Class

    ''' <summary>
    ''' G53 targets for one axis, stored as written because G53 words are machine coordinates;
    ''' FirstLine is the line of the first one.
    ''' </summary>
    Public Class MachineMoveInfo    ' Machine coord absolute Gxx X/Y/Z target
        Public Count As Integer
        Public Min As Single
        Public Max As Single
        Public FirstLine As Integer

        Friend Sub Add(ByVal target As Single, ByVal line As Integer)
            If Count = 0 Then
                Min = target
                Max = target
                FirstLine = line
            Else
                Min = System.Math.Min(Min, target)
                Max = System.Math.Max(Max, target)
            End If
            Count += 1
        End Sub
    End Class

    ''' <summary>
    ''' Result of GetMaxSizeBounds. The constructor takes the legacy size, offset, line count and
    ''' mode strings, and the stock, probe, machine, move and cut fields are assigned after
    ''' construction.
    ''' </summary>
    Public Class JobParameters
        Public Sub New(ByVal jobWidthValue As Single, ByVal jobLengthValue As Single, ByVal jobHeightValue As Single, ByVal jobXOffsetValue As Single, ByVal jobYOffsetValue As Single, ByVal jobSafeZValue As Single, ByVal jobCutDepthValue As Single, ByVal numberOfLinesValue As Integer, ByVal UMode As String, ByVal JUnit As String, ByVal SON As String, ByVal SOFF As String, ByVal TList As String)
            JobWidth = jobWidthValue
            JobLength = jobLengthValue
            JobHeight = jobHeightValue
            ' GetMaxSizeBounds passes min(lowest X or Y, 0) as the X/Y offsets, the highest Z as
            ' JobSafeZ, and the depth below Z 0 as a positive JobCutDepth. JobWidth, JobLength and
            ' JobHeight are the X, Y and Z ranges.
            JobXOffset = jobXOffsetValue
            JobYOffset = jobYOffsetValue
            JobSafeZ = jobSafeZValue
            JobCutDepth = jobCutDepthValue
            NumberOfLines = numberOfLinesValue
            UnitMode = UMode
            JobUnit = JUnit
            SpindleON = SON
            SpindleOFF = SOFF
            ToolList = TList
        End Sub

        Public JobWidth As Single ' Legacy max rect in work coords (job width in X).
        Public JobLength As Single ' Legacy (in Y)
        Public JobHeight As Single ' Most -Z depth in work coords
        Public JobXOffset As Single ' Work offset X at end (return to). Or 0. Work coords
        Public JobYOffset As Single ' Work Offset Y at end (return to). Or 0. Work coors.
        Public JobSafeZ As Single ' Top Z in work coords, as far as we can tell from gcode.
        Public JobCutDepth As Single ' Bottom depth in work coords, as far as we can tell from gcode.
        Public NumberOfLines As Integer ' Number of memory lines
        Public UnitMode As String ' G90/G91 or not found in gcode
        Public JobUnit As String ' G20/21 Units
        Public SpindleON As String ' M3/M4 or not detected
        Public SpindleOFF As String ' M5 or not detected
        Public ToolList As String ' Total gathered tool list here
        ''' <summary>
        ''' StockX/Y/Z stay 0 when no stock comment was found.
        ''' </summary>
        Public StockX As Single         ' (W stock W400 or StockSize: X400...)
        Public StockY As Single
        Public StockZ As Single
        Public Material As String = ""  ' (MATERIAL: Valsplank)
        Public ProbeCount As Integer    ' All probes find
        Public ProbeX As New ProbeAxisInfo
        Public ProbeY As New ProbeAxisInfo
        Public ProbeZ As New ProbeAxisInfo
        Public ProbeModalCount As Integer
        Public ProbeModalLine As Integer
        Public ProbeModalText As String = ""
        Public FeedMissingLine As Integer
        Public FeedMissingText As String = ""
        Public ToolChangeCount As Integer
        Public ToolChangeFirstLine As Integer
        Public RezeroFirstLine As Integer
        Public RezeroAxes As String = ""        ' "X/Y/Z"
        Public MachineX As New MachineMoveInfo  ' G53 in machine coord (G53 respects unit mode)
        Public MachineY As New MachineMoveInfo
        Public MachineZ As New MachineMoveInfo
        Public MoveStartX As New PosSpan        ' All XYZ movers G0-3 (not g38) (Not g53?) Secondary limit
        Public MoveStartY As New PosSpan        ' in work coord until rezeroed
        Public MoveStartZ As New PosSpan
        Public MoveWorkX As New PosSpan         ' All XYZ movers G0-3 coords. (not g38, g53, unless rezeroed) Main limit
        Public MoveWorkY As New PosSpan         ' Work coords. (after rezeroing)
        Public MoveWorkZ As New PosSpan
        Public CutStartX As New PosSpan         ' XY work coord cut range until rezeroed [F based]
        Public CutStartY As New PosSpan
        Public CutWorkX As New PosSpan          ' Cut span (x, y), work coords. Z is Z scale/coloring reference
        Public CutWorkY As New PosSpan

    End Class

    ''' <summary>
    ''' Places one axis's gathered spans on the machine coordinate line. Start-frame values are
    ''' added to the current machine position, work-frame values to work zero (machinePos −
    ''' workPos), and G53 values are used as they are. Nothing inputs or zero counts leave the
    ''' matching spans empty.
    ''' </summary>
    Public Shared Function ComputeReach(ByVal moveStart As PosSpan, ByVal moveWork As PosSpan, ByVal probe As ProbeAxisInfo, ByVal g53 As MachineMoveInfo, ByVal machinePos As Double, ByVal workPos As Double, ByVal maxTravel As Double, ByVal homesNegative As Boolean) As AxisReach
        Dim reach As New AxisReach()
        ' The sign of maxTravel is ignored; the homing side alone decides which end of the window
        ' is 0.
        maxTravel = System.Math.Abs(maxTravel)
        reach.TravelLo = If(homesNegative, 0.0, -maxTravel)
        reach.TravelHi = If(homesNegative, maxTravel, 0.0)
        reach.Now = machinePos
        ' Machine position minus work position gives the machine coordinate of work 0: machine
        ' −200 with work 50 puts work zero at −250.
        reach.WorkZero = machinePos - workPos

        ' Start coords are relative to the current machine position
        If moveStart IsNot Nothing AndAlso moveStart.Count > 0 Then
            ' Start-frame values are offsets from where the machine stood, so the current position
            ' is the base: a start span of −10..40 with the machine at −200 becomes −210..−160.
            reach.Job.Add(machinePos + moveStart.Min)
            reach.Job.Add(machinePos + moveStart.Max)
        End If
        ' Work coords are relative to the work zero
        If moveWork IsNot Nothing AndAlso moveWork.Count > 0 Then
            ' Work-frame values are measured from work zero: with zero at −250, a work span of
            ' 0..100 becomes −250..−150. Both frames feed the same Job span.
            reach.Job.Add(reach.WorkZero + moveWork.Min)
            reach.Job.Add(reach.WorkZero + moveWork.Max)
            reach.JobUsesWorkZero = True
        End If
        If probe IsNot Nothing AndAlso probe.Count > 0 Then
            reach.ProbeCount = probe.Count
            reach.ProbeTravel = probe.MaxTravel
            reach.ProbeLine = probe.MaxTravelLine
            reach.ProbeRezeroed = probe.Rezeroed
            reach.ProbeFirstLine = probe.FirstLine
            ' Start-frame probe targets are placed from the current position, and ProbeFromNow
            ' records that this row depends on where the machine stands now.
            If probe.RelCount > 0 Then
                reach.ProbeRel.Add(machinePos + probe.RelMin)
                reach.ProbeRel.Add(machinePos + probe.RelMax)
                reach.Probe.Add(reach.ProbeRel.Low)
                reach.Probe.Add(reach.ProbeRel.High)
                reach.ProbeFromNow = True
            End If
            ' Work-frame probe targets are placed from work zero; both kinds also widen the
            ' combined Probe span.
            If probe.AbsCount > 0 Then
                reach.ProbeAbs.Add(reach.WorkZero + probe.AbsMin)
                reach.ProbeAbs.Add(reach.WorkZero + probe.AbsMax)
                reach.Probe.Add(reach.ProbeAbs.Low)
                reach.Probe.Add(reach.ProbeAbs.High)
            End If
            ' Probes counted in neither frame are reported as unplaced; Math.Max keeps the figure
            ' from going negative.
            reach.ProbeUnplaced = System.Math.Max(0, probe.Count - probe.RelCount - probe.AbsCount)
        End If
        ' G53 values are already machine coordinates and are used without any offset.
        If g53 IsNot Nothing AndAlso g53.Count > 0 Then
            reach.Machine.Add(g53.Min)
            reach.Machine.Add(g53.Max)
            reach.MachineLine = g53.FirstLine
        End If
        Return reach
    End Function

    ''' <summary>
    ''' Scans the text once and returns a JobParameters holding the legacy XYZ extents (the b*
    ''' values) and per-axis move and cut spans split by frame. It also collects probe and G53
    ''' records, tool changes, rezero lines, missing-feed and modal-probe warnings, units, spindle
    ''' codes, and stock and material from comments. Each axis has a state that decides which span a
    ''' value lands in. Absolute moves and G92/G10 L20 put an axis in PosWork, while probes and G53
    ''' moves make it PosUnknown until it is set again. Any exception returns Nothing, so callers
    ''' must check for it.
    ''' </summary>
    Public Function GetMaxSizeBounds(ByVal gcode As String) As JobParameters
        Try
            Dim gNumberOfLines As Integer = 0 ' Initialize number of lines
            ' Initialize with most extreme values
            Dim bXMax As Single = Single.MinValue
            Dim bYMax As Single = Single.MinValue
            Dim bZMax As Single = Single.MinValue
            Dim bXMin As Single = Single.MaxValue
            Dim bYMin As Single = Single.MaxValue
            Dim bZMin As Single = Single.MaxValue
            ' xf/yf/zf is the current position, in whichever frame each axis's state says; G91
            ' values add to it.
            Dim xf As Single = 0.0F
            Dim yf As Single = 0.0F
            Dim zf As Single = 0.0F
            ' Tracks G90/G91
            Dim absoluteMode As Boolean = True
            ' Modal motion code across lines: −1 before any, 0–3 for G0–G3, and 38 after a G38
            ' probe word.
            Dim currentMode As Integer = -1 ' can be G0, 1, 2, 3 or 38 (probe)
            ' Mode strings keep the last value seen and stay "" when the code never appears.
            Dim gCurrentUnitMode As String = ""
            Dim gCurrentPositionMode As String = ""
            Dim gCurrentSpindleMode As String = ""
            Dim gCurrentSpindleOff As String = ""
            Dim gToolList As New List(Of String)
            Dim stockX As Single = 0.0F
            Dim stockY As Single = 0.0F
            Dim stockZ As Single = 0.0F
            Dim material As String = ""
            Dim cultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' Per axis state: 0 = start coords, 1 = work coords, 2 = unknown (excluded)
            Dim stateX As Integer = PosStart
            Dim stateY As Integer = PosStart
            Dim stateZ As Integer = PosStart
            Dim ProbeCount As Integer = 0
            Dim ProbeModalCount As Integer = 0
            Dim ProbeModalLine As Integer = 0
            Dim ProbeModalText As String = ""
            ' feedSeen turns true at the first positive F. Until then, the first feed, arc or
            ' probe move is recorded as missing its feed.
            Dim feedSeen As Boolean = False
            Dim FeedMissingLine As Integer = 0
            Dim FeedMissingText As String = ""
            Dim ToolChangeCount As Integer = 0
            Dim ToolChangeFirst As Integer = 0
            Dim RezeroFirstLine As Integer = 0
            Dim rezeroX As Boolean = False
            Dim rezeroY As Boolean = False
            Dim rezeroZ As Boolean = False
            Dim xProbe As New ProbeAxisInfo
            Dim yProbe As New ProbeAxisInfo
            Dim zProbe As New ProbeAxisInfo
            Dim g53X As New MachineMoveInfo
            Dim g53Y As New MachineMoveInfo
            Dim g53Z As New MachineMoveInfo
            ' Job moves
            Dim jStartX As New PosSpan
            Dim jStartY As New PosSpan
            Dim jStartZ As New PosSpan
            Dim jCurrentX As New PosSpan
            Dim jCurrentY As New PosSpan
            Dim jCurrentZ As New PosSpan
            ' Cut range
            Dim cStartX As New PosSpan
            Dim cStartY As New PosSpan
            Dim cCurrentX As New PosSpan
            Dim cCurrentY As New PosSpan

            ' Split on LF only; a CR left at the end of a line is removed by the Trim calls below.
            Dim lines As String() = gcode.Split(vbLf)
            ' For each gcode line
            For Each line As String In lines
                ' 1-based line counter used for tool, probe, rezero and warning line numbers;
                ' blank lines count too.
                gNumberOfLines += 1
                ' Stock / material: harvest from ; or ( comments normally placed upfront
                ' 1) "STOCKSIZE: X400 Y300 Z6"
                If stockX = 0.0F AndAlso stockY = 0.0F AndAlso stockZ = 0.0F Then
                    ' Stock is looked for only while all three sizes are still 0, so the first
                    ' line that yields a non-zero size wins. The whole line is upper-cased and
                    ' searched, whether or not it is a comment.
                    Dim up As String = line.ToUpperInvariant()
                    Dim seIdx As Integer = up.IndexOf("STOCKSIZE:")
                    If seIdx >= 0 Then
                        ' 10 is the length of "STOCKSIZE:"; the rest, such as " X400 Y300 Z6)",
                        ' goes to ParseStockSize.
                        ParseStockSize(up.Substring(seIdx + 10), stockX, stockY, stockZ)
                    ElseIf up.IndexOf("STOCK:") >= 0 Then
                        ' "STOCKSIZE:" does not contain "STOCK:", so the order of the two tests
                        ' matters only for a line holding both. 6 is the length of "STOCK:".
                        ParseStockWht(up.Substring(up.IndexOf("STOCK:") + 6), stockX, stockY, stockZ)
                    End If
                End If
                ' Material is read only from comment lines, judged after
                ' GCodeGeometryBuilder.StripLineNumber. The text after "MATERIAL:" keeps its
                ' original case.
                If material = "" Then
                    ' "(MATERIAL: Valsplank)"
                    Dim body As String = GCodeGeometryBuilder.StripLineNumber(line.Trim())
                    If body.StartsWith(";") OrElse body.StartsWith("(") Then
                        ' Scan for material
                        Dim mx As Integer = body.IndexOf("MATERIAL:", StringComparison.OrdinalIgnoreCase)
                        If mx >= 0 Then
                            ' 9 is the length of "MATERIAL:"; ExtractStampText trims the rest and
                            ' drops a closing ')'.
                            material = ExtractStampText(body, mx + 9)
                        End If
                    End If
                End If

                ' Split the line into words
                Dim words As String() = SplitString(line.Trim())
                ' Continue if line empty
                If words.Length = 0 Then Continue For

                ' Loop through each word for this line
                Dim numWords As Integer = words.Length - 1
                ' Per-line words
                Dim dX As Boolean = False
                ' Per-line flags and values start cleared for each line. A d* flag is set only
                ' when its value parsed, so a malformed coordinate counts as absent.
                Dim dY As Boolean = False
                Dim dZ As Boolean = False
                Dim dI As Boolean = False
                Dim dJ As Boolean = False
                Dim dR As Boolean = False
                Dim rX As Single = 0.0F
                Dim rY As Single = 0.0F
                Dim rZ As Single = 0.0F
                Dim rI As Single = 0.0F
                Dim rJ As Single = 0.0F
                Dim rR As Single = 0.0F
                Dim machineMove As Boolean = False       ' G53 present in line
                Dim rezeroToken As Boolean = False       ' G92 present in line
                Dim rezeroCmd As Boolean = False         ' G10 present in line
                Dim probeLine As Boolean = False         ' G38 present in line
                Dim toolOffset As Boolean = False        ' G43 present in line
                Dim homeMove As Boolean = False          ' G28/G30 present in line
                Dim modalFeedValue As Boolean = False    ' line carries a non zero F word
                Dim lWord As Integer = -1                ' L word (G10 L2/L20)
                ' SplitString has already stripped comment text, which is why stock and material
                ' are read from the raw line above.
                For i As Integer = 0 To numWords
                    ' Words are upper-cased with the invariant culture and compared whole, so "G1"
                    ' and "G01" match but "G1.5" does not.
                    Dim wordUpper = words(i).Trim().ToUpperInvariant()
                    If wordUpper.Length = 0 Then Continue For
                    ' G-code (one per word)
                    If wordUpper.StartsWith("G38") Then
                        ' StartsWith covers G38.2 to G38.5. currentMode stays 38, so later
                        ' coordinate-only lines are treated as probes too.
                        currentMode = 38 ' Probe
                        probeLine = True
                    ElseIf wordUpper.StartsWith("G43") Then
                        ' Tool Length Offset
                        toolOffset = True
                    ElseIf wordUpper = "G28" OrElse wordUpper = "G30" OrElse wordUpper.StartsWith("G28.") OrElse wordUpper.StartsWith("G30.") Then
                        ' G28 is G0 to a waypoint, G30 to an alternate one
                        homeMove = True
                    ElseIf wordUpper = "G53" Then
                        machineMove = True
                    ElseIf wordUpper = "G92" Then
                        ' Coordinate System Offset (not G92.1-3)
                        rezeroToken = True
                    ElseIf wordUpper = "G10" Then
                        ' Coordinate System Data (Set Offset)
                        rezeroCmd = True
                    ElseIf wordUpper.StartsWith("L") Then
                        ' modifier token, only L1 2 or 20 together with G10
                        Integer.TryParse(wordUpper.Substring(1), lWord)
                    ElseIf wordUpper = "G90" Then
                        absoluteMode = True
                        gCurrentPositionMode = "G90"
                    ElseIf wordUpper = "G91" Then
                        absoluteMode = False
                        gCurrentPositionMode = "G91"
                    ElseIf wordUpper = "G20" Then
                        gCurrentUnitMode = "G20"
                    ElseIf wordUpper = "G21" Then
                        gCurrentUnitMode = "G21"
                        ' G0 - G3, initiate possible XYZ coordinate move
                    ElseIf wordUpper = "G0" OrElse wordUpper = "G00" Then
                        currentMode = 0
                    ElseIf wordUpper = "G1" OrElse wordUpper = "G01" Then
                        currentMode = 1
                    ElseIf wordUpper = "G2" OrElse wordUpper = "G02" Then
                        currentMode = 2
                    ElseIf wordUpper = "G3" OrElse wordUpper = "G03" Then
                        currentMode = 3
                    ElseIf wordUpper.StartsWith("M") Then
                        ' Spindle
                        Dim mCode As Integer
                        ' M3/M4 set the spindle-on text and M5 the spindle-off text. Other M
                        ' codes, M6 included, are left to the tool change test below.
                        If Integer.TryParse(wordUpper.Substring(1), mCode) Then
                            If mCode = 3 Then
                                gCurrentSpindleMode = "M3"
                            ElseIf mCode = 4 Then
                                gCurrentSpindleMode = "M4"
                            ElseIf mCode = 5 Then
                                gCurrentSpindleOff = "M5"
                            End If
                        End If
                    ElseIf wordUpper.StartsWith("T") Then
                        ' Tool number with the line it was found on
                        Dim toolNumber As Integer
                        If Integer.TryParse(wordUpper.Substring(1), toolNumber) Then
                            ' Each tool is stored as "number:line", e.g. "3:120". Repeats are
                            ' kept, so the list records every T word with a whole number.
                            gToolList.Add(toolNumber.ToString() & ":" & gNumberOfLines.ToString())
                        End If
                    ElseIf wordUpper.StartsWith("F") Then
                        ' Feed rate, 0 is deemed as missing
                        Dim fVal As Single
                        ' An F of 0, or one that does not parse, does not count as a feed.
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, fVal) AndAlso fVal > 0.0F Then
                            modalFeedValue = True
                        End If
                        ' X Y Z I J R words
                    ElseIf wordUpper.StartsWith("X") Then
                        ' The flag is raised only when the number parses, so a word such as "X"
                        ' with no value leaves the axis untouched.
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rX) Then
                            dX = True
                        End If
                    ElseIf wordUpper.StartsWith("Y") Then
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rY) Then
                            dY = True
                        End If
                    ElseIf wordUpper.StartsWith("Z") Then
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rZ) Then
                            dZ = True
                        End If
                    ElseIf wordUpper.StartsWith("I") Then
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rI) Then
                            dI = True
                        End If
                    ElseIf wordUpper.StartsWith("J") Then
                        If Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rJ) Then
                            dJ = True
                        End If
                    ElseIf wordUpper.StartsWith("R") AndAlso Single.TryParse(wordUpper.Substring(1), Globalization.NumberStyles.Any, cultureInfo, rR) Then
                        dR = True
                    End If
                Next

                ' Remember that a feed rate was given
                If modalFeedValue Then
                    ' Once a positive F is seen, it counts for the rest of the file, as feed is
                    ' modal.
                    feedSeen = True
                End If
                ' Tool change: T word or M6 at the start of the line
                Dim uLine As String = line.Trim().ToUpperInvariant()
                ' A line that starts with T, or with M6 once zeros are removed (so M06 counts), is
                ' a tool change; ToolChangeFirst keeps the first such line.
                If uLine.StartsWith("T") OrElse uLine.Replace("0", "").StartsWith("M6") Then
                    ToolChangeCount += 1
                    If ToolChangeFirst = 0 Then ToolChangeFirst = gNumberOfLines
                End If
                ' Classification of a line with coordinates
                If dX OrElse dY OrElse dZ OrElse ((dI OrElse dJ) AndAlso (currentMode = 2 OrElse currentMode = 3)) Then
                    ' Only lines that can move or set an axis are classified; I/J alone counts
                    ' only in arc mode. Values on a G92 or G10 L20 line name the current position
                    ' rather than a target. So the current position is first folded into the
                    ' legacy bounds, with the named axes passed as PosUnknown. Each named axis
                    ' then takes the new value and enters the work frame.
                    If rezeroToken OrElse (rezeroCmd AndAlso lWord = 20) Then
                        ' Rezero line (G92 or G10 L20). Fold the pre rezero position first.
                        FoldLegacy(If(dX, PosUnknown, stateX), If(dY, PosUnknown, stateY), If(dZ, PosUnknown, stateZ), xf, yf, zf, bXMin, bXMax, bYMin, bYMax, bZMin, bZMax)
                        ' Note this was a rezero line
                        If RezeroFirstLine = 0 Then RezeroFirstLine = gNumberOfLines
                        ' RezeroFirstLine and the rezeroed axes collect across the file: G92 Z0
                        ' followed by G92 X0 Y0 gives "X/Y/Z".
                        rezeroX = rezeroX OrElse dX
                        rezeroY = rezeroY OrElse dY
                        rezeroZ = rezeroZ OrElse dZ
                        ' Probed axes that get rezeroed
                        If dX AndAlso stateX = PosUnknown AndAlso xProbe.Count > 0 Then xProbe.Rezeroed = True
                        ' A probed axis stays PosUnknown until something sets it, so a rezero that
                        ' follows is recorded as the probe's rezero.
                        If dY AndAlso stateY = PosUnknown AndAlso yProbe.Count > 0 Then yProbe.Rezeroed = True
                        If dZ AndAlso stateZ = PosUnknown AndAlso zProbe.Count > 0 Then zProbe.Rezeroed = True
                        If dX Then
                            xf = rX
                            stateX = PosWork
                        End If
                        If dY Then
                            yf = rY
                            stateY = PosWork
                        End If
                        If dZ Then
                            zf = rZ
                            stateZ = PosWork
                        End If
                    ElseIf rezeroCmd OrElse toolOffset Then
                        ' Other G10 forms or tool offset. Fold the current position
                        FoldLegacy(If(dX, PosUnknown, stateX), If(dY, PosUnknown, stateY), If(dZ, PosUnknown, stateZ), xf, yf, zf, bXMin, bXMax, bYMin, bYMax, bZMin, bZMax)
                    ElseIf machineMove Then
                        ' G53 machine coords, fold prior side and note machine coord
                        FoldLegacy(If(dX, PosUnknown, stateX), If(dY, PosUnknown, stateY), If(dZ, PosUnknown, stateZ), xf, yf, zf, bXMin, bXMax, bYMin, bYMax, bZMin, bZMax)
                        ' The G10 and G43 lines above fold the current position but change neither
                        ' positions nor states. G53 values are machine coordinates, so they go to
                        ' the machine records, and the axis leaves both spans until it is set
                        ' again.
                        If dX Then
                            g53X.Add(rX, gNumberOfLines)
                            stateX = PosUnknown
                        End If
                        If dY Then
                            g53Y.Add(rY, gNumberOfLines)
                            stateY = PosUnknown
                        End If
                        If dZ Then
                            g53Z.Add(rZ, gNumberOfLines)
                            stateZ = PosUnknown
                        End If
                    Else
                        ' Feed move or probe before any F word was given
                        If Not feedSeen AndAlso FeedMissingLine = 0 AndAlso Not homeMove Then
                            ' The missing-feed warning keeps only the first feed, arc or probe
                            ' move that comes before any positive F; G28/G30 lines are left out.
                            If (currentMode = 1) OrElse (currentMode = 2) OrElse (currentMode = 3) OrElse (currentMode = 38) Then
                                FeedMissingLine = gNumberOfLines
                                FeedMissingText = line.Trim()
                            End If
                        End If
                        ' New target position (absolute or relative)
                        Dim rNewX As Single = xf
                        ' Targets start at the current position. A G90 value replaces it and a G91
                        ' value adds to it: at X10 under G91, X-3 targets X7.
                        Dim rNewY As Single = yf
                        Dim rNewZ As Single = zf
                        If dX Then
                            rNewX = If(absoluteMode, rX, xf + rX)
                        End If
                        If dY Then
                            rNewY = If(absoluteMode, rY, yf + rY)
                        End If
                        If dZ Then
                            rNewZ = If(absoluteMode, rZ, zf + rZ)
                        End If
                        ' Probe move
                        If (currentMode = 38) AndAlso Not homeMove Then
                            ' A G38 probe stops where it makes contact, so the end is unknown. The
                            ' pre-probe position is folded, the target and travel are recorded per
                            ' named axis, and each named axis becomes PosUnknown.
                            FoldLegacy(If(dX, PosUnknown, stateX), If(dY, PosUnknown, stateY), If(dZ, PosUnknown, stateZ), xf, yf, zf, bXMin, bXMax, bYMin, bYMax, bZMin, bZMax)
                            ProbeCount += 1
                            ' A probe triggered by a modal G38 on a line without a G38 word is
                            ' counted separately, and the first such line and its text are kept.
                            If Not probeLine Then
                                ' Probe by modal G38 without G38 on this line
                                ProbeModalCount += 1
                                If ProbeModalLine = 0 Then
                                    ProbeModalLine = gNumberOfLines
                                    ProbeModalText = line.Trim()
                                End If
                            End If
                            If dX Then
                                RecordProbe(xProbe, absoluteMode, rX, xf, rNewX, stateX, gNumberOfLines)
                                stateX = PosUnknown
                            End If
                            If dY Then
                                RecordProbe(yProbe, absoluteMode, rY, yf, rNewY, stateY, gNumberOfLines)
                                stateY = PosUnknown
                            End If
                            If dZ Then
                                RecordProbe(zProbe, absoluteMode, rZ, zf, rNewZ, stateZ, gNumberOfLines)
                                stateZ = PosUnknown
                            End If
                            ' The target is kept as the current position, though the named axes
                            ' are now excluded from spans until set again.
                            xf = rNewX
                            yf = rNewY
                            zf = rNewZ
                        Else
                            ' Feed moves count for the cut range
                            Dim cutFoldMove As Boolean = ((currentMode = 1) OrElse (currentMode = 2) OrElse (currentMode = 3)) AndAlso Not homeMove
                            ' For feed and arc moves, the start point also joins the cut span, in
                            ' the frame the axis was in before this move.
                            If cutFoldMove Then
                                ' Start point of the cut
                                FoldSpan(stateX, cStartX, cCurrentX, xf)
                                FoldSpan(stateY, cStartY, cCurrentY, yf)
                            End If
                            ' An absolute move puts the axis into work coords
                            If absoluteMode Then
                                ' An absolute value fixes the axis in work coordinates. The state
                                ' changes before the end point is folded, so the end lands in the
                                ' work spans while the start above stayed in its old frame.
                                If dX Then stateX = PosWork
                                If dY Then stateY = PosWork
                                If dZ Then stateZ = PosWork
                            End If
                            ' Arc end points alone can miss the bulge of an arc, so the circle's
                            ' extreme points along the way are added.
                            If currentMode = 2 OrElse currentMode = 3 Then
                                ' Arc support, center from I/J or R
                                If dI OrElse dJ OrElse dR Then
                                    ' Arcs are skipped while X or Y is PosUnknown because their
                                    ' start point is not known.
                                    If stateX <> PosUnknown AndAlso stateY <> PosUnknown Then
                                        Dim cX As Single = 0.0F     ' Arc center X
                                        Dim cY As Single = 0.0F
                                        Dim arcSpot As Boolean = False
                                        ' I/J take precedence over R; K is not read.
                                        If dI OrElse dJ Then
                                            ' Center from I J (K ignored)
                                            cX = xf + rI
                                            cY = yf + rJ
                                            arcSpot = True
                                        ElseIf dR Then
                                            ' Center derived from the R
                                            Dim lX As Double = CDbl(rNewX) - CDbl(xf)
                                            ' lX/lY is the chord from the start to the target.
                                            Dim lY As Double = CDbl(rNewY) - CDbl(yf)
                                            Dim chordSq As Double = lX * lX + lY * lY
                                            If chordSq > 0.0000001 Then
                                                ' hSq is the squared distance from the chord
                                                ' midpoint to the centre, R² − c²/4. It is clamped
                                                ' at 0 when R is shorter than half the chord.
                                                Dim hSq As Double = CDbl(rR) * CDbl(rR) - chordSq / 4.0
                                                If hSq < 0.0 Then
                                                    hSq = 0.0
                                                End If
                                                ' t = h / c scales the chord vector to length h, so
                                                ' t·(−lY, lX) is the offset from the midpoint to the
                                                ' centre.
                                                Dim t As Double = Math.Sqrt(hSq / chordSq)
                                                ' s picks the side: left of travel for G3, right for
                                                ' G2, and a negative R flips it.
                                                Dim s As Double = If(currentMode = 2, -1.0, 1.0) * If(rR < 0, -1.0, 1.0)
                                                ' Example: from (0,0) to (8,0) with R5 under G3, c²
                                                ' = 64, hSq = 9 and t = 3/8, so the centre is (4,3).
                                                cX = CSng(xf + lX / 2.0 - s * t * lY)
                                                cY = CSng(yf + lY / 2.0 + s * t * lX)
                                                arcSpot = True
                                            End If
                                        End If
                                        ' UpdateArcBounds runs twice: once into the legacy bounds,
                                        ' and once into fresh extremes for this arc alone so they
                                        ' can be folded into the job and cut spans by frame.
                                        If arcSpot Then
                                            ' Expand the legacy bounds with the arc bulge
                                            UpdateArcBounds(xf, yf, rNewX, rNewY, cX, cY, currentMode = 2, bXMin, bXMax, bYMin, bYMax)
                                            ' Arc extremes on their own for the spans
                                            Dim arcMinX As Single = Single.MaxValue
                                            Dim arcMaxX As Single = Single.MinValue
                                            Dim arcMinY As Single = Single.MaxValue
                                            Dim arcMaxY As Single = Single.MinValue
                                            UpdateArcBounds(xf, yf, rNewX, rNewY, cX, cY, currentMode = 2, arcMinX, arcMaxX, arcMinY, arcMaxY)
                                            ' An extreme left at Single.MaxValue means the arc
                                            ' passed no 0/90/180/270° point of its circle.
                                            If arcMinX <> Single.MaxValue Then
                                                FoldSpan(stateX, jStartX, jCurrentX, arcMinX)
                                                FoldSpan(stateX, jStartX, jCurrentX, arcMaxX)
                                            End If
                                            If arcMinY <> Single.MaxValue Then
                                                FoldSpan(stateY, jStartY, jCurrentY, arcMinY)
                                                FoldSpan(stateY, jStartY, jCurrentY, arcMaxY)
                                            End If
                                            ' Same for the cut range
                                            If arcMinX <> Single.MaxValue Then
                                                FoldSpan(stateX, cStartX, cCurrentX, arcMinX)
                                                FoldSpan(stateX, cStartX, cCurrentX, arcMaxX)
                                            End If
                                            If arcMinY <> Single.MaxValue Then
                                                FoldSpan(stateY, cStartY, cCurrentY, arcMinY)
                                                FoldSpan(stateY, cStartY, cCurrentY, arcMaxY)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' Cumulate legacy bounds
                            If stateX <> PosUnknown Then
                                ' Legacy bounds take the target of every axis not PosUnknown,
                                ' named or not, so an axis missing from the line adds its
                                ' unchanged value.
                                bXMin = System.Math.Min(bXMin, rNewX)
                                bXMax = System.Math.Max(bXMax, rNewX)
                            End If
                            If stateY <> PosUnknown Then
                                bYMin = System.Math.Min(bYMin, rNewY)
                                bYMax = System.Math.Max(bYMax, rNewY)
                            End If
                            If stateZ <> PosUnknown Then
                                bZMin = System.Math.Min(bZMin, rNewZ)
                                bZMax = System.Math.Max(bZMax, rNewZ)
                            End If
                            ' Move end point into the job spans
                            If dX Then FoldSpan(stateX, jStartX, jCurrentX, rNewX)
                            ' Job spans take only the axes named on the line, in the frame set
                            ' above.
                            If dY Then FoldSpan(stateY, jStartY, jCurrentY, rNewY)
                            If dZ Then FoldSpan(stateZ, jStartZ, jCurrentZ, rNewZ)
                            If cutFoldMove Then
                                FoldSpan(stateX, cStartX, cCurrentX, rNewX)
                                FoldSpan(stateY, cStartY, cCurrentY, rNewY)
                            End If
                            xf = rNewX
                            yf = rNewY
                            zf = rNewZ
                        End If
                    End If
                End If
            Next
            ' Nothing found on an axis
            If bXMin = System.Single.MaxValue Then
                ' An axis with no value still holds its Single.MaxValue seed, so it is reset to 0
                ' and its range below comes out as 0.
                bXMin = 0
                bXMax = 0
            End If
            If bYMin = System.Single.MaxValue Then
                bYMin = 0
                bYMax = 0
            End If
            If bZMin = System.Single.MaxValue Then
                bZMin = 0
                bZMax = 0
            End If
            ' Ranges are rounded to 4 decimals: bounds of −5 and 120.00004 give a width of 125.
            Dim gXRound As Double = Math.Round(bXMax - bXMin, 4) ' Round to 4 decimal places
            Dim gYRound As Double = Math.Round(bYMax - bYMin, 4)
            Dim gZRound As Double = Math.Round(bZMax - bZMin, 4)
            ' Offsets are the lowest value when it is below 0, otherwise 0: a lowest X of −5 gives
            ' −5, and one of 3 gives 0.
            Dim minXMin As Double = Math.Round(System.Math.Min(bXMin, 0.0F), 4)
            Dim minYMin As Double = Math.Round(System.Math.Min(bYMin, 0.0F), 4)
            ' The top Z is taken as is. The depth on the next line is the negative of the lowest
            ' Z, or 0: a lowest Z of −3.2 gives 3.2, and one of 2 gives 0.
            Dim maxZMax As Double = Math.Round(bZMax, 4)
            ' Depth below zero as a positive number
            Dim maxZMin As Double = Math.Round(System.Math.Max(0.0F, -bZMin), 4)
            Dim strToolList As String = ""
            ' Tools are joined with '|' after each entry, e.g. "1:12|3:120|".
            For Each tl In gToolList
                strToolList += tl.ToString() + "|"
            Next
            Dim jp As New JobParameters(gXRound, gYRound, gZRound, minXMin, minYMin, maxZMax, maxZMin, gNumberOfLines, gCurrentPositionMode, gCurrentUnitMode, gCurrentSpindleMode, gCurrentSpindleOff, strToolList)
            jp.StockX = stockX
            jp.StockY = stockY
            jp.StockZ = stockZ
            jp.Material = material
            jp.ProbeCount = ProbeCount
            jp.ProbeModalCount = ProbeModalCount
            jp.ProbeModalLine = ProbeModalLine
            jp.ProbeModalText = ProbeModalText
            jp.FeedMissingLine = FeedMissingLine
            jp.FeedMissingText = FeedMissingText
            jp.ToolChangeCount = ToolChangeCount
            jp.ToolChangeFirstLine = ToolChangeFirst
            jp.RezeroFirstLine = RezeroFirstLine
            ' Only the rezeroed axes are joined, in X, Y, Z order, e.g. "X/Z"; none gives "".
            jp.RezeroAxes = String.Join("/", {If(rezeroX, "X", ""), If(rezeroY, "Y", ""), If(rezeroZ, "Z", "")}.Where(Function(a) a <> ""))
            jp.ProbeX = xProbe
            jp.ProbeY = yProbe
            jp.ProbeZ = zProbe
            jp.MachineX = g53X
            jp.MachineY = g53Y
            jp.MachineZ = g53Z
            jp.MoveStartX = jStartX
            jp.MoveStartY = jStartY
            jp.MoveStartZ = jStartZ
            jp.MoveWorkX = jCurrentX
            jp.MoveWorkY = jCurrentY
            jp.MoveWorkZ = jCurrentZ
            jp.CutStartX = cStartX
            jp.CutStartY = cStartY
            jp.CutWorkX = cCurrentX
            jp.CutWorkY = cCurrentY

            Return jp
        Catch
            ' Any exception, such as a Nothing gcode, ends the whole scan with Nothing.
            Return Nothing
        End Try
    End Function

    ' Fold a pending legacy interp end point (sx..sz) into the span before a rezero,
    ' keep old behavior for non rezero stuff
    Private Shared Sub FoldLegacy(ByVal sx As Integer, ByVal sy As Integer, ByVal sz As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single,
            ByRef minX As Single, ByRef maxX As Single, ByRef minY As Single, ByRef maxY As Single, ByRef minZ As Single, ByRef maxZ As Single)
        ' min/max are passed ByRef and widened in place. A PosUnknown axis is left out; a PosStart
        ' or PosWork axis is included.
        If Not sx = PosUnknown Then
            minX = System.Math.Min(minX, x)
            maxX = System.Math.Max(maxX, x)
        End If
        If Not sy = PosUnknown Then
            minY = System.Math.Min(minY, y)
            maxY = System.Math.Max(maxY, y)
        End If
        If Not sz = PosUnknown Then
            minZ = System.Math.Min(minZ, z)
            maxZ = System.Math.Max(maxZ, z)
        End If
    End Sub

    ' Fold v=one axis pending length into the span of one coord system according to the state
    ' normally starting span is is used until cut begins. Work span goes on all moving gcode until rezero
    Private Shared Sub FoldSpan(ByVal state As Integer, ByVal startSpan As PosSpan, ByVal workSpan As PosSpan, ByVal v As Single)
        If state = PosWork Then
            workSpan.Add(v)   ' real job, work system
        ElseIf state = PosStart Then
            startSpan.Add(v)   ' sub-start band
        End If                      ' state 2 = excluded
    End Sub

    ' Record probe travel and the probe target span
    Private Sub RecordProbe(ByVal info As ProbeAxisInfo, ByVal absMode As Boolean, ByVal word As Single, ByVal current As Single, ByVal target As Single, ByVal state As Integer, ByVal line As Integer)
        ' Records one probe on one axis. In G91 the travel is the word's absolute value, and in
        ' G90 it is the distance from the current point. The target goes to the span matching the
        ' axis's frame.
        If Not absMode Then
            info.AddTravel(System.Math.Abs(word), line)
            ' A start-frame target goes to Rel, a work-frame target to Abs, and an unknown-frame
            ' target to neither, though it was still counted above.
            If state = PosStart Then
                info.AddRel(target)
                ' relative moves do not go to abs
            End If
            If state = PosWork Then
                info.AddAbs(target)
            End If
        Else
            ' An absolute probe's travel is known only when the axis is in work coordinates: from
            ' Z5 to Z−10 it is 15; otherwise 0 is recorded. Its target is a work coordinate in
            ' either case.
            info.AddTravel(If(state = PosWork, System.Math.Abs(target - current), 0.0F), line)
            info.AddAbs(target)
        End If
    End Sub

    ' Incrementally cover the extremes of one arc
    Private Sub UpdateArcBounds(ByVal sx As Single, ByVal sy As Single, ByVal ex As Single, ByVal ey As Single, ByVal cx As Single, ByVal cy As Single, ByVal clockwise As Boolean, ByRef minX As Single, ByRef maxX As Single, ByRef minY As Single, ByRef maxY As Single)
        ' Widens the bounds by each of the circle's four axis extremes (0°, 90°, 180°, 270°) that
        ' the arc passes. The arc's end points are not added here; the caller folds those itself.
        Dim dx As Double = CDbl(sx) - CDbl(cx)
        Dim dy As Double = CDbl(sy) - CDbl(cy)
        Dim r As Double = Math.Sqrt(dx * dx + dy * dy)
        If r < 0.0000001 Then Exit Sub

        ' alpha and beta are the start and end angles around the centre.
        Dim alpha As Double = Math.Atan2(sy - cy, sx - cx)
        Dim beta As Double = Math.Atan2(ey - cy, ex - cx)
        ' The sweep is measured in the travel direction, so it is positive for both G2 and G3.
        Dim sweep As Double = If(clockwise, alpha - beta, beta - alpha)
        ' A sweep at or near 0 becomes a whole turn, so an arc that ends at its start covers all
        ' four extremes.
        Do While sweep <= 0.0000001
            sweep += 2 * Math.PI
        Loop

        ' For each extreme, dt is how far it lies from the start in the travel direction, folded
        ' into 0..2π; it is on the arc when dt ≤ sweep.
        For i As Integer = 0 To 3
            Dim t As Double = i * Math.PI / 2 ' 0, 90, 180, 270
            Dim dt As Double = If(clockwise, alpha - t, t - alpha)
            Do While dt < 0
                dt += 2 * Math.PI
            Loop
            Do While dt >= 2 * Math.PI
                dt -= 2 * Math.PI
            Loop
            ' Example: counter-clockwise from (1,0) to (0,1) about the origin, the sweep is π/2,
            ' so the 0° and 90° points pass and the 180° and 270° ones do not.
            If dt <= sweep Then
                Dim hx As Single = CSng(cx + r * Math.Cos(t))
                Dim hy As Single = CSng(cy + r * Math.Sin(t))
                minX = System.Math.Min(minX, hx)
                maxX = System.Math.Max(maxX, hx)
                minY = System.Math.Min(minY, hy)
                maxY = System.Math.Max(maxY, hy)
            End If
        Next i
    End Sub


    ''' <summary>
    ''' Reads W, H and T values, e.g. "W400 H300 T18", as stock X, Y and Z. \b needs the letter to
    ''' start a word, so one inside a longer word is not taken. A missing letter leaves that ByRef
    ''' value unchanged.
    ''' </summary>
    Private Sub ParseStockWht(ByVal s As String, ByRef sx As Single, ByRef sy As Single, ByRef sz As Single)
        Try
            Dim mx As Match = Regex.Match(s, "\bW\s*(-?\d+(\.\d+)?)")
            Dim my As Match = Regex.Match(s, "\bH\s*(-?\d+(\.\d+)?)")
            Dim mz As Match = Regex.Match(s, "\bT\s*(-?\d+(\.\d+)?)")
            If mx.Success Then
                Single.TryParse(mx.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sx)
            End If
            If my.Success Then
                Single.TryParse(my.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sy)
            End If
            If mz.Success Then
                Single.TryParse(mz.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sz)
            End If
        Catch
            ' NVM
        End Try
    End Sub

    ''' <summary>
    ''' Returns the trimmed text from startIdx to the end of the line. For "(MATERIAL: Pine)" with
    ''' startIdx after the tag, it returns "Pine". Bad input gives "".
    ''' </summary>
    Private Function ExtractStampText(ByVal line As String, ByVal startIdx As Integer) As String
        Try
            ' startIdx equal to the length is allowed and yields "".
            If startIdx < 0 OrElse startIdx > line.Length Then Return ""

            ' Check if there's an opening bracket before our position
            Dim beforeStamp As String = line.Substring(0, startIdx)
            Dim afterStamp As String = line.Substring(startIdx).Trim()

            ' If we opened a bracket before and there's a closing bracket at the end, remove it
            If beforeStamp.Contains("(") AndAlso afterStamp.EndsWith(")") Then
                ' A closing ')' is dropped only when a '(' comes before the tag, so ";MATERIAL:
                ' Pine (dry)" keeps its bracket.
                afterStamp = afterStamp.Substring(0, afterStamp.Length - 1).TrimEnd()
            End If

            Return afterStamp
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Takes the first X, Y and Z number after "STOCKSIZE:". No word boundary is required, and a
    ''' missing axis leaves its ByRef value unchanged.
    ''' </summary>
    Private Sub ParseStockSize(ByVal s As String, ByRef sx As Single, ByRef sy As Single, ByRef sz As Single)
        Try
            Dim mx As Match = Regex.Match(s, "X\s*(-?\d+(\.\d+)?)")
            Dim my As Match = Regex.Match(s, "Y\s*(-?\d+(\.\d+)?)")
            Dim mz As Match = Regex.Match(s, "Z\s*(-?\d+(\.\d+)?)")
            If mx.Success Then
                Single.TryParse(mx.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sx)
            End If
            If my.Success Then
                Single.TryParse(my.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sy)
            End If
            If mz.Success Then
                Single.TryParse(mz.Groups(1).Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, sz)
            End If
        Catch
            ' Whatever
        End Try
    End Sub

    ''' <summary>
    ''' Strips CR, splits on LF and passes the lines to JobTimeEstimator.EstimateSeconds with
    ''' Nothing as the second argument. Empty or Nothing text returns 0 without calling it.
    ''' </summary>
    Public Function CalculateJobTimeCURR(gcode As String) As Double
        If String.IsNullOrEmpty(gcode) Then
            Return 0.0
        End If
        Return JobTimeEstimator.EstimateSeconds(gcode.Replace(vbCr, "").Split(vbLf), Nothing)
    End Function

    ''' <summary>
    ''' Estimates seconds by summing, per line, a trapezoidal move time limited by the F feed and
    ''' the per-axis speed and acceleration limits, plus G4 P dwell. F is taken per minute and
    ''' divided by 60, so the axis limits must be in the same per-second units. No time is added
    ''' before the first G0–G3, or while no positive F has been seen. G0 uses the last F rather than
    ''' a rapid rate.
    ''' </summary>
    Public Function CalculateJobTime(gcode As String, xMaxSpeed As Double, yMaxSpeed As Double, zMaxSpeed As Double, xAccel As Double, yAccel As Double, zAccel As Double) As Double
        Dim totalTime As Double = 0.0
        Dim currentX As Double = 0.0
        Dim currentY As Double = 0.0
        Dim currentZ As Double = 0.0
        Dim feedRatePerSecond As Double = 0.0 ' Converted to mm per second
        Dim isAbsolute As Boolean = True ' Assuming absolute positioning by default
        ' −1 until a G0–G3 is seen; lines before that can add only dwell time.
        Dim currentMotionMode As Integer = -1 ' No motion mode seen yet
        ' Splitting on CRLF, CR and LF with RemoveEmptyEntries handles any line ending and drops
        ' blank lines.
        Dim lines As String() = gcode.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Regex to capture G-code commands and parameters
        Dim commandRegex As New Regex("([A-Z])([-+]?\d*\.?\d+)", RegexOptions.IgnoreCase)

        For Each line In lines
            Dim trimLine As String = line.Trim().ToUpper()

            If String.IsNullOrWhiteSpace(trimLine) OrElse trimLine.StartsWith("(") OrElse trimLine.StartsWith(";") Then
                Continue For
            End If

            ' The regex takes each letter with the number right after it: "G1X10.5F600" gives G 1,
            ' X 10.5 and F 600. Letters without a number are ignored.
            Dim matches As MatchCollection = commandRegex.Matches(trimLine)
            If matches.Count = 0 Then Continue For

            ' New target position
            Dim newX As Double = currentX
            Dim newY As Double = currentY
            Dim newZ As Double = currentZ
            Dim arcI As Double = 0
            Dim arcJ As Double = 0
            Dim isDwell As Boolean = False
            Dim dwellSeconds As Double = 0

            For Each wordMatch As Match In matches
                Dim key As String = wordMatch.Groups(1).Value
                Dim value As Double

                If Double.TryParse(wordMatch.Groups(2).Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                    Select Case key
                        Case "G"
                            ' Truncation maps G01 to 1 and G38.2 to 38, which matches no case.
                            ' G90/G91 apply to the coordinate words after them in the line.
                            Select Case CInt(Math.Truncate(value))
                                Case 0, 1, 2, 3
                                    currentMotionMode = CInt(Math.Truncate(value))
                                Case 4 ' Dwell (G04 P...)
                                    isDwell = True
                                Case 90
                                    isAbsolute = True
                                Case 91
                                    isAbsolute = False
                            End Select
                        Case "F"
                            ' F is taken per minute: F600 gives 10 per second, and it stays in
                            ' force for later lines.
                            feedRatePerSecond = value / 60.0 ' Convert from mm/min to mm/sec
                        Case "X"
                            If isAbsolute Then
                                newX = value
                            Else
                                newX += value
                            End If
                        Case "Y"
                            If isAbsolute Then
                                newY = value
                            Else
                                newY += value
                            End If
                        Case "Z"
                            If isAbsolute Then
                                newZ = value
                            Else
                                newZ += value
                            End If
                        Case "I"
                            arcI = value
                        Case "J"
                            arcJ = value
                        Case "P"
                            ' P is stored on every line but used only with G4.
                            dwellSeconds = value
                    End Select
                End If
            Next

            ' Dwell is always the same time, add it and continue
            If isDwell AndAlso dwellSeconds > 0 Then
                ' A G4 with P > 0 adds P as seconds and skips motion for that line, without
                ' updating the position.
                totalTime += dwellSeconds
                Continue For
            End If
            If currentMotionMode < 0 Then  ' Ignore all lines until first motion move
                Continue For
            End If

            ' Calculate time for the move if feed rate is valid
            If feedRatePerSecond > 0 Then
                ' Lines without X/Y/Z have zero distance and add nothing, so F- or S-only lines
                ' cost no time.
                If currentMotionMode <= 1 Then ' 0 or 1, Straight line moves
                    Dim dx As Double = newX - currentX
                    Dim dy As Double = newY - currentY
                    Dim dz As Double = newZ - currentZ
                    Dim distance As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)

                    If distance > 0 Then
                        totalTime += CalculateMoveTimeWithAccel(distance, dx, dy, dz, feedRatePerSecond, xMaxSpeed, yMaxSpeed, zMaxSpeed, xAccel, yAccel, zAccel)
                    End If

                ElseIf currentMotionMode = 2 OrElse currentMotionMode = 3 Then
                    ' I/J are offsets from the start, and the path length is the radius times the
                    ' swept angle: a quarter circle of radius 10 is 15.71.
                    Dim centerX As Double = currentX + arcI
                    Dim centerY As Double = currentY + arcJ
                    Dim radius As Double = Math.Sqrt(arcI * arcI + arcJ * arcJ)

                    If radius > 0 Then
                        Dim startAngle As Double = Math.Atan2(currentY - centerY, currentX - centerX)
                        Dim endAngle As Double = Math.Atan2(newY - centerY, newX - centerX) - startAngle
                        ' The sweep is made negative for G2 and positive for G3, so equal start
                        ' and end points count a full turn.
                        If currentMotionMode = 2 AndAlso endAngle >= 0 Then
                            endAngle -= 2 * Math.PI
                        ElseIf currentMotionMode = 3 AndAlso endAngle <= 0 Then
                            endAngle += 2 * Math.PI
                        End If

                        Dim distance As Double = Math.Abs(radius * endAngle)
                        If distance > 0 Then
                            ' Axis ratios for an arc come from its start-to-end chord, and Z is
                            ' left out of them.
                            totalTime += CalculateMoveTimeWithAccel(distance, newX - currentX, newY - currentY, 0, feedRatePerSecond, xMaxSpeed, yMaxSpeed, zMaxSpeed, xAccel, yAccel, zAccel)
                        End If
                    End If
                End If
            End If

            ' Update current coordinates to match new position
            currentX = newX
            ' The position advances even when no time was added, so a move before the first F
            ' still sets the start of the next.
            currentY = newY
            currentZ = newZ
        Next

        Return totalTime
    End Function

    ''' <summary>
    ''' Time for one straight move under a trapezoidal speed profile. The path speed is the feed
    ''' capped by each axis's speed limit, and the acceleration is the tightest axis limit. A
    ''' distance, feed, speed or acceleration of 0 or less returns 0.
    ''' </summary>
    Private Function CalculateMoveTimeWithAccel(distance As Double, dx As Double, dy As Double, dz As Double, jobFeedRate As Double, xMaxSpeed As Double, yMaxSpeed As Double, zMaxSpeed As Double, xAccel As Double, yAccel As Double, zAccel As Double) As Double
        If distance <= 0 OrElse jobFeedRate <= 0 Then Return 0.0

        ' Direction cosines of the move; an axis that does not move gets ratio 0 and sets no
        ' limit.
        Dim xRatio As Double = Math.Abs(dx) / distance
        Dim yRatio As Double = Math.Abs(dy) / distance
        Dim zRatio As Double = Math.Abs(dz) / distance

        ' Calculate allowed feed rate based on axis speed limits
        Dim maxFeedXAxis As Double = If(xRatio > 0, xMaxSpeed / xRatio, Double.MaxValue)
        ' An axis limit v allows a path speed of v / ratio: a 45° XY move with 5 per second on
        ' each axis can run at 7.07 per second.
        Dim maxFeedYAxis As Double = If(yRatio > 0, yMaxSpeed / yRatio, Double.MaxValue)
        Dim maxFeedZAxis As Double = If(zRatio > 0, zMaxSpeed / zRatio, Double.MaxValue)
        Dim allowedFeedRate As Double = Math.Min(jobFeedRate, Math.Min(maxFeedXAxis, Math.Min(maxFeedYAxis, maxFeedZAxis)))

        If allowedFeedRate <= 0 Then Return 0

        ' Calculate allowed feedRate based on axis acceleration limits
        Dim maxAccelXAxis As Double = If(xRatio > 0, xAccel / xRatio, Double.MaxValue)
        Dim maxAccelYAxis As Double = If(yRatio > 0, yAccel / yRatio, Double.MaxValue)
        Dim maxAccelZAxis As Double = If(zRatio > 0, zAccel / zRatio, Double.MaxValue)
        ' Acceleration is limited the same way, taking the tightest axis.
        Dim accel As Double = Math.Min(maxAccelXAxis, Math.Min(maxAccelYAxis, maxAccelZAxis))

        If accel <= 0 Then Return 0

        ' Calculate ramp-up distances
        Dim rampDistance As Double = (allowedFeedRate * allowedFeedRate) / (2 * accel)
        ' rampDistance is the distance needed to reach full speed, v²/2a. When two ramps fit, the
        ' move accelerates, cruises and decelerates. Distance 100, speed 10 and accel 100 give
        ' ramps of 0.5, taking 0.1 s each, plus 9.9 s cruising: 10.1 s in all.
        If 2 * rampDistance <= distance Then
            Dim timeRampDown As Double = allowedFeedRate / accel
            Dim cruisingDistance As Double = distance - 2 * rampDistance
            Dim timeCruising As Double = cruisingDistance / allowedFeedRate
            Return timeRampDown * 2 + timeCruising
        Else
            ' Not enough distance to reach target speed, calculate max speed at half-way point
            Dim maxAchievableSpeed As Double = Math.Sqrt(distance * accel)
            ' Otherwise the speed peaks halfway at sqrt(d·a): distance 0.5 and accel 100 peak at
            ' 7.07, giving 2 × 0.0707 = 0.141 s.
            Dim timeRampUpAndDown As Double = maxAchievableSpeed / accel * 2
            Return timeRampUpAndDown
        End If

    End Function
    ''' <summary>
    ''' Modal snapshot produced by GetGCodeStateAtLine. Text properties start as "(Not found ...)"
    ''' markers, which GetStartupGCode tests for with Contains to leave unknown modes out.
    ''' </summary>
    Public Class GCodeState
        Public Property X As Single
        Public Property Y As Single
        Public Property Z As Single
        Public Property A As Single
        Public Property B As Single
        Public Property C As Single
        Public Property LastI As Single
        Public Property LastJ As Single
        Public Property LastK As Single
        Public Property XUsed As Boolean
        Public Property YUsed As Boolean
        Public Property ZUsed As Boolean
        Public Property AUsed As Boolean
        Public Property BUsed As Boolean
        Public Property CUsed As Boolean
        Public Property SpindleState As String = "(Not found - M3/M4/M5)"
        Public Property FeedRate As Single
        Public Property SpindleSpeed As Single
        Public Property MaxDwellDuration As Single
        Public Property DwellUsed As Boolean = False
        Public Property UnitMode As String = "(Not found - G20/G21)"
        Public Property PositionMode As String = "(Not found - G90/G91)"
        Public Property Plane As String = "(Not found - G17/G18/G19)"
        Public Property LastMotionType As String = "(Not found - G0/G1/G2/G3)"
        Public Property CurrentTool As String = "(No tool specified)"
    End Class


    ''' <summary>
    ''' Replays lines from index 0 to lineNumber − 1 to rebuild what holds at the point where a job
    ''' would resume. This covers position, A/B/C, feed, spindle speed and state, units, distance
    ''' mode, plane, last motion, tool and longest G4 dwell. Lines naming G53, G10, G92, G28, G30,
    ''' G38 or G43 have their axis and arc words ignored, so they do not move the tracked work
    ''' position.
    ''' </summary>
    Public Function GetGCodeStateAtLine(gLines As List(Of String), lineNumber As Integer) As GCodeState
        Dim state As New GCodeState

        ' Initialize spindle and tool state
        Dim spindleActive As String = "M5" ' Default to spindle off
        ' Spindle starts as M5 and the tool as a not-found text; both replace the class defaults
        ' in the returned state.
        Dim currentToolNumber As String = "(No Tool # found)"

        ' Initialize position to zero
        Dim x As Single = 0
        Dim y As Single = 0
        Dim z As Single = 0
        Dim a As Single = 0
        Dim b As Single = 0
        Dim c As Single = 0

        ' Initialize modal values
        Dim feedRate As Single = 0
        Dim spindleSpeed As Single = 0
        Dim maxMDuration As Single = 0
        Dim positionMode As Boolean = True ' true = absolute, false = relative
        ' Plane Modes: Always initialize to X-Y default
        Dim currentPlane As String = "G17"

        ' Track the last motion type for arcs
        Dim lastMotionType As String = Nothing
        ' lastIJK holds I, J and K at indexes 0 to 2.
        Dim lastIJK(2) As Single

        ' Iterate lines until our lineNumber, reading from the start of the file.
        For i As Integer = 0 To lineNumber - 1
            ' lineNumber must not exceed gLines.Count, or the index goes out of range.
            Dim gLine As String = gLines(i).Trim()

            ' Skip empty lines or lines containing only comments
            If String.IsNullOrWhiteSpace(gLine) OrElse gLine.StartsWith(";") OrElse gLine.StartsWith("(") Then
                Continue For
            End If

            ' Remove inline comments
            Dim cleanLine As String = RemoveGCodeComments(gLine)

            ' Continue with next line if now empty
            If String.IsNullOrWhiteSpace(cleanLine) Then Continue For

            ' Parse each G-code word (XYZIJKABC FSPTM)
            Dim words As New List(Of String)()
            ' Words are split before each listed letter, so "G1X5.5F300" gives "G1", "X5.5" and
            ' "F300". Letters outside the list, such as H or N, stay attached to the word before,
            ' so "G43H1" is one word.
            Dim currentWord As String = ""
            For Each letter As Char In cleanLine
                If "XYZABCFIJKMGPST".Contains(Char.ToUpper(letter)) AndAlso currentWord.Length > 0 Then
                    words.Add(currentWord.Trim())
                    currentWord = ""
                End If
                currentWord &= letter
            Next
            If currentWord.Length > 0 Then
                words.Add(currentWord.Trim())
            End If

            ' Lines with coordinate system offsets or machine moves (G10/G92/G53 etc.) do not move the work position
            Dim offsetOnLine As Boolean = False
            ' A whole line is treated as an offset, machine or probe line if any of its G words
            ' matches. Leading zeros are removed first, so G053 counts as G53.
            For Each word In words
                Dim wordUpper = word.Trim().ToUpperInvariant()
                If wordUpper.Length >= 2 AndAlso wordUpper(0) = "G"c Then
                    Dim gnum As String = "G" & New String(wordUpper.Substring(1).TakeWhile(Function(ch) Char.IsDigit(ch) OrElse ch = "."c).ToArray()).TrimStart("0"c)
                    If gnum = "G53" OrElse gnum = "G10" OrElse gnum = "G92" OrElse gnum = "G28" OrElse gnum = "G30" OrElse gnum.StartsWith("G38") OrElse gnum.StartsWith("G43") _
                    OrElse gnum.StartsWith("G92.") OrElse gnum.StartsWith("G28.") OrElse gnum.StartsWith("G30.") Then
                        offsetOnLine = True
                        Exit For
                    End If
                End If
            Next

            ' Update position and other codes based on each G-code word
            For Each word In words
                If String.IsNullOrWhiteSpace(word) Then Continue For
                Dim trimmedWord As String = word.Trim()
                ' Skip coordinate words on offset lines
                If offsetOnLine AndAlso "XYZABCIJK".IndexOf(Char.ToUpperInvariant(trimmedWord(0))) >= 0 Then
                    ' On those lines, axis and arc words are skipped so the replayed work position
                    ' is not moved by them; other words such as F still apply.
                    Continue For
                End If
                ' Normalize G0 instead of G000, G1 instead of G01, or T6
                For Each prefix In {"G"c, "M"c, "P"c, "T"c}
                    ' Leading zeros are stripped from G, M, P and T numbers: "G01" becomes "G1",
                    ' "G00" becomes "G0" and "T06" becomes "T6".
                    If trimmedWord.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso trimmedWord.Length > 1 Then
                        Dim numberPart As String = trimmedWord.Substring(1).TrimStart("0"c)
                        If numberPart = "" Then numberPart = "0"
                        trimmedWord = prefix & numberPart
                        Exit For
                    End If
                Next
                ' Select Case True takes the first matching test, so the exact G and M tests run
                ' before the prefix tests further down.
                Select Case True
                    Case trimmedWord.Equals("G90", StringComparison.OrdinalIgnoreCase)
                        positionMode = True
                        state.PositionMode = "G90"
                    Case trimmedWord.Equals("G91", StringComparison.OrdinalIgnoreCase)
                        positionMode = False
                        state.PositionMode = "G91"
                    Case trimmedWord.Equals("G20", StringComparison.OrdinalIgnoreCase)
                        state.UnitMode = "G20"
                    Case trimmedWord.Equals("G21", StringComparison.OrdinalIgnoreCase)
                        state.UnitMode = "G21"
                    Case trimmedWord.Equals("G17", StringComparison.OrdinalIgnoreCase) OrElse
                     trimmedWord.Equals("G18", StringComparison.OrdinalIgnoreCase) OrElse
                     trimmedWord.Equals("G19", StringComparison.OrdinalIgnoreCase)
                        currentPlane = trimmedWord
                        state.Plane = trimmedWord
                    Case trimmedWord.StartsWith("X", StringComparison.OrdinalIgnoreCase)
                        Dim xVal As Single
                        ' Only a parsed value moves the axis and marks it used; under G91 it is
                        ' added to the tracked position.
                        If TryParseCoord(trimmedWord, xVal) Then
                            If positionMode Then
                                x = xVal
                            Else
                                x += xVal ' Relative mode
                            End If
                            state.XUsed = True
                        End If
                    Case trimmedWord.StartsWith("Y", StringComparison.OrdinalIgnoreCase)
                        Dim yVal As Single
                        If TryParseCoord(trimmedWord, yVal) Then
                            If positionMode Then
                                y = yVal
                            Else
                                y += yVal
                            End If
                            state.YUsed = True
                        End If
                    Case trimmedWord.StartsWith("Z", StringComparison.OrdinalIgnoreCase)
                        Dim zVal As Single
                        If TryParseCoord(trimmedWord, zVal) Then
                            If positionMode Then
                                z = zVal
                            Else
                                z += zVal
                            End If
                            state.ZUsed = True
                        End If
                    Case trimmedWord.StartsWith("A", StringComparison.OrdinalIgnoreCase)
                        Dim aVal As Single
                        If TryParseCoord(trimmedWord, aVal) Then
                            If positionMode Then
                                a = aVal
                            Else
                                a += aVal
                            End If
                            state.AUsed = True
                        End If
                    Case trimmedWord.StartsWith("B", StringComparison.OrdinalIgnoreCase)
                        Dim bVal As Single
                        If TryParseCoord(trimmedWord, bVal) Then
                            If positionMode Then
                                b = bVal
                            Else
                                b += bVal
                            End If
                            state.BUsed = True
                        End If
                    Case trimmedWord.StartsWith("C", StringComparison.OrdinalIgnoreCase)
                        Dim cVal As Single
                        If TryParseCoord(trimmedWord, cVal) Then
                            If positionMode Then
                                c = cVal
                            Else
                                c += cVal
                            End If
                            state.CUsed = True
                        End If


                        ' Feed-Spindle Detection Commands


                    Case (trimmedWord.Equals("M3", StringComparison.OrdinalIgnoreCase) _
                          OrElse trimmedWord.Equals("M4", StringComparison.OrdinalIgnoreCase) _
                          OrElse trimmedWord.Equals("M5", StringComparison.OrdinalIgnoreCase))
                        spindleActive = trimmedWord
                    ' Feed and spindle speed keep their last value, and stay 0 if never given.
                    Case trimmedWord.StartsWith("F", StringComparison.OrdinalIgnoreCase)
                        Dim fVal As Single
                        If TryParseCoord(trimmedWord, fVal) Then
                            feedRate = fVal
                        End If
                    Case trimmedWord.StartsWith("S", StringComparison.OrdinalIgnoreCase)
                        Dim sVal As Single
                        If TryParseCoord(trimmedWord, sVal) Then
                            spindleSpeed = sVal
                        End If
                    Case trimmedWord.Equals("G1", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G1"
                    Case trimmedWord.Equals("G2", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G2"
                        lastMotionType = "G2"
                    Case trimmedWord.Equals("G3", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G3"
                        lastMotionType = "G3"
                    Case trimmedWord.Equals("G5", StringComparison.OrdinalIgnoreCase)
                        state.LastMotionType = "G5"
                    Case trimmedWord.StartsWith("I", StringComparison.OrdinalIgnoreCase)
                        Dim iVal As Single
                        If TryParseCoord(trimmedWord, iVal) Then
                            lastIJK(0) = iVal
                        End If
                    Case trimmedWord.StartsWith("J", StringComparison.OrdinalIgnoreCase)
                        Dim jVal As Single
                        If TryParseCoord(trimmedWord, jVal) Then
                            lastIJK(1) = jVal
                        End If
                    Case trimmedWord.StartsWith("K", StringComparison.OrdinalIgnoreCase)
                        Dim kVal As Single
                        If TryParseCoord(trimmedWord, kVal) Then
                            lastIJK(2) = kVal
                        End If

                        ' Dwell handling: G4 followed by a P word
                    Case trimmedWord.Equals("G4", StringComparison.OrdinalIgnoreCase)
                        ' G4 sets the dwell flag, and the next P word on this or a later line
                        ' supplies its duration; the longest duration is kept.
                        state.DwellUsed = True
                    Case trimmedWord.StartsWith("P", StringComparison.OrdinalIgnoreCase) AndAlso state.DwellUsed
                        Dim pVal As Single
                        If TryParseCoord(trimmedWord, pVal) Then
                            maxMDuration = Math.Max(maxMDuration, pVal)
                            state.DwellUsed = False
                        End If

                        ' T-tool change for tool info
                    Case trimmedWord.StartsWith("T", StringComparison.OrdinalIgnoreCase) AndAlso trimmedWord.Length > 1
                        Dim toolNumber As Integer
                        ' Any T word with a whole number records the current tool as "T" plus that
                        ' number.
                        If Integer.TryParse(trimmedWord.Substring(1), _
                                        Globalization.NumberStyles.Integer, _
                                        Globalization.CultureInfo.InvariantCulture, _
                                        toolNumber) Then
                            currentToolNumber = "T" & toolNumber.ToString()
                        End If
                End Select
            Next

            ' Handle arc end point for G2/G3 lines
            If lastMotionType IsNot Nothing AndAlso lastIJK IsNot Nothing Then
                Dim newPos() As Single = CalculateArcEndpoint(x, y, z, lastIJK, lastMotionType, currentPlane)
                x = newPos(0)
                y = newPos(1)
                z = newPos(2)

                ' Reset arc data after use
                lastMotionType = Nothing
                lastIJK = New Single(2) {}
            End If
        Next

        ' Final modal values
        state.X = x
        state.Y = y
        state.Z = z
        state.A = a
        state.B = b
        state.C = c
        state.SpindleState = spindleActive
        state.FeedRate = feedRate
        state.SpindleSpeed = spindleSpeed
        state.Plane = currentPlane
        state.MaxDwellDuration = maxMDuration
        state.CurrentTool = currentToolNumber

        state.LastI = lastIJK(0)
        state.LastJ = lastIJK(1)
        state.LastK = lastIJK(2)

        Return state
    End Function

    ''' <summary>
    ''' Parses the number after the one-letter prefix with the invariant culture. A bare letter
    ''' returns False and leaves result unchanged.
    ''' </summary>
    Private Function TryParseCoord(token As String, ByRef result As Single) As Boolean
        If token.Length <= 1 Then Return False
        Return Single.TryParse(token.Substring(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Drops text inside parentheses and everything after a ';' outside them, then trims. "G1 X5
    ''' (go) F100 ; end" becomes "G1 X5  F100". The first ')' ends a comment.
    ''' </summary>
    Private Function RemoveGCodeComments(input As String) As String
        Dim result As New StringBuilder()
        Dim inParenthesis As Boolean = False
        For Each c As Char In input
            If c = "("c Then
                inParenthesis = True
            ElseIf c = ")"c Then
                inParenthesis = False
            ElseIf Not inParenthesis Then
                ' A ';' inside parentheses does not end the line, because it is skipped while
                ' inParenthesis is true.
                If c = ";"c Then Exit For ' Stop processing after semicolon comment
                result.Append(c)
            End If
        Next
        Return result.ToString().Trim()
    End Function

    Private Function CalculateArcEndpoint(x As Single, y As Single, z As Single, ijk() As Single, arcMode As String, currentPlane As String) As Single()
        ' Arc end point mirrored through the arc center
        Dim result(2) As Single
        Dim newX As Single = x + ijk(0)
        Dim newY As Single = y + ijk(1)
        Dim newZ As Single = z + ijk(2)
        Dim endX As Single
        Dim endY As Single
        Dim endZ As Single

        Select Case currentPlane
            Case "G17" ' XY Plane. Mirror arc offsets between start and center for G2 (CW), oppposite for G3 (CCW)
                Dim radius As Single = Math.Sqrt(ijk(0) * ijk(0) + ijk(1) * ijk(1))
                Dim angRef As Single = Math.Atan2(ijk(1), ijk(0))
                ' Mirror-offset arc axis, either choice according to the current motion
                If arcMode = "G2" Then
                    angRef -= Math.PI  ' Clockwise
                Else
                    angRef += Math.PI  ' Counterclockwise
                End If
                endX = newX + radius * Math.Cos(angRef)
                endY = newY + radius * Math.Sin(angRef)
                endZ = z ' No Z in XY plane
            Case "G18" ' ZX Plane
                Dim radius As Single = Math.Sqrt(ijk(0) * ijk(0) + ijk(2) * ijk(2))
                Dim angRef As Single = Math.Atan2(ijk(2), ijk(0))
                If arcMode = "G2" Then
                    angRef -= Math.PI  ' Clockwise
                Else
                    angRef += Math.PI  ' Counterclockwise
                End If
                endX = newX + radius * Math.Cos(angRef)
                endY = y ' No Y in ZX plane
                endZ = newZ + radius * Math.Sin(angRef)
            Case "G19" ' YZ Plane
                Dim radius As Single = Math.Sqrt(ijk(1) * ijk(1) + ijk(2) * ijk(2))
                Dim angRef As Single = Math.Atan2(ijk(2), ijk(1))
                If arcMode = "G2" Then
                    angRef -= Math.PI  ' Clockwise
                Else
                    angRef += Math.PI  ' Counterclockwise
                End If
                endX = x ' No X in YZ plane
                endY = newY + radius * Math.Cos(angRef)
                endZ = newZ + radius * Math.Sin(angRef)
        End Select
        result(0) = endX
        result(1) = endY
        result(2) = endZ

        Return result
    End Function

    ''' <summary>
    ''' Builds the text sent before resuming a job. It sets units and distance mode, rapids Z to
    ''' safeZHeight, rapids XY to the saved point, and starts the spindle with the longest dwell
    ''' seen. The spindle starts before the descent normally and after it in laser mode. Then come
    ''' rapids to the saved Z, B and C, and finally the plane and feed. Not-found values are left
    ''' out, and each command ends in CRLF.
    ''' </summary>
    Public Function GetStartupGCode(state As GCodeState, safeZHeight As Single, laserMode As Boolean) As String
        Dim startupGCode As String = ""

        ' Add Unit and Positioning Modes
        If Not String.IsNullOrEmpty(state.UnitMode) AndAlso Not state.UnitMode.Contains("(Not found") Then
            ' Modes come first so the coordinates below are read in the units and distance mode
            ' the job was in.
            startupGCode &= state.UnitMode & vbCrLf
        End If
        If Not String.IsNullOrEmpty(state.PositionMode) AndAlso Not state.PositionMode.Contains("(Not found") Then
            startupGCode &= state.PositionMode & vbCrLf
        End If

        'Move Z to SAFE original Height
        If state.ZUsed Then
            ' The rapid to the safe height comes before the XY rapid, so the tool is raised before
            ' it travels.
            startupGCode &= "G0 Z" & safeZHeight.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
        End If
        ' Move to XY
        If state.XUsed Or state.YUsed Then
            ' Only axes the job used are written, e.g. "G0 X12.5 Y40".
            startupGCode &= "G0"
            If state.XUsed Then startupGCode &= " X" & state.X.ToString(Globalization.CultureInfo.InvariantCulture)
            If state.YUsed Then startupGCode &= " Y" & state.Y.ToString(Globalization.CultureInfo.InvariantCulture)
            startupGCode &= vbCrLf
        End If

        Dim spindleMode As String = ""
        If state.SpindleState.Contains("(Not found") Then
            spindleMode = ""
        Else
            spindleMode = state.SpindleState
        End If

        ' Spindle RPM
        If laserMode = False And (state.SpindleState = "M3" Or state.SpindleState = "M4") Then
            ' Outside laser mode, the spindle starts at its recorded speed, and waits the longest
            ' dwell seen, before the tool descends. M5 or a not-found state writes no spindle
            ' line.
            startupGCode &= spindleMode & " S" & state.SpindleSpeed.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
            ' Dwell for spindle spin up
            If state.MaxDwellDuration > 0 Then
                startupGCode &= "G4 P" & state.MaxDwellDuration.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
            End If
        End If

        ' Move to Z
        If state.ZUsed Then
            ' The descent to the saved Z comes after the XY move.
            startupGCode &= "G0 Z" & state.Z.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
        End If

        ' Rapid move to previous B and C positions if used
        If state.BUsed Then
            ' B and C, when used, get their own rapid moves after Z.
            startupGCode &= "G0 B" & state.B.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
        End If
        If state.CUsed Then
            startupGCode &= "G0 C" & state.C.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
        End If

        ' For laser plasma recommended behavior, Spindle ON afterwards
        If laserMode = True And (state.SpindleState = "M3" Or state.SpindleState = "M4") Then
            ' In laser mode the spindle line comes last, after all positioning moves.
            startupGCode &= state.SpindleState & " S" & state.SpindleSpeed.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
            ' Dwell after switching on
            If state.MaxDwellDuration > 0 Then
                startupGCode &= "G4 P" & state.MaxDwellDuration.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf
            End If
        End If

        ' Add Feed Rate and Plane
        Dim motionStr As String = ""
        ' A feed of 0 falls back to 1000.
        Dim feedStr As String = If(state.FeedRate = 0, 1000, state.FeedRate.ToString(Globalization.CultureInfo.InvariantCulture))
        If Not state.LastMotionType.Contains("(Not found") Then
           motionStr = state.LastMotionType
        End If
        Dim planeStr As String = ""
        If Not state.Plane.Contains("(Not found") Then
            planeStr = state.Plane
        End If

        ' The closing line carries the plane, when known, and the feed, e.g. "G17 F1200", followed
        ' by an empty line.
        startupGCode &= planeStr & " F" & feedStr & vbCrLf & vbCrLf
        Return startupGCode

    End Function

    ''' <summary>
    ''' Replays the state up to lineStartNumber, builds the startup text and returns it split into
    ''' lines. An out-of-range number throws ArgumentException.
    ''' </summary>
    Public Function JobStartUpGcode(gCodeLines As List(Of String), lineStartNumber As Integer, maxSafeZHeight As Single, LaserMode As Boolean) As List(Of String)

        ' lineStartNumber is 1-based and must lie within the list.
        If lineStartNumber < 1 Or lineStartNumber > gCodeLines.Count Then
            Throw New ArgumentException("Invalid line number", "lineStartNumber")
        End If

        ' The 1-based number is passed as the replay count, so lines up to and including
        ' lineStartNumber are applied.
        Dim state As GCodeState = GetGCodeStateAtLine(gCodeLines, lineStartNumber)
        Dim result As String = GetStartupGCode(state, maxSafeZHeight, LaserMode)
        Dim gcodeList As New List(Of String)()
        ' The CRLF split yields two empty strings from the text's closing blank line.
        gcodeList.AddRange(result.Split({vbCrLf}, StringSplitOptions.None))

        ' Delete empty last line if produced after vbcrlf, we dont want that to throw off the caller
        If gcodeList(gcodeList.Count - 1) = "" Then
            ' Only the last empty string is removed, so the list ends with one empty entry.
            gcodeList.RemoveAt(gcodeList.Count - 1)
        End If
        Return gcodeList

    End Function

    ''' <summary>
    ''' Rotates a point about the origin by angleRad in the chosen plane (G17 XY, G18 ZX, G19 YZ),
    ''' leaving the third axis unchanged; any other plane name throws. For G17 at 90°, (1,0,z)
    ''' becomes (0,1,z).
    ''' </summary>
    Public Function RotateCoord(x As Double, y As Double, z As Double, angleRad As Double, plane As String) As Double()
        Dim cosA As Double = Math.Cos(angleRad)
        Dim sinA As Double = Math.Sin(angleRad)

        ' Simple rotation of the position in the selected plane
        If plane.Equals("G17", StringComparison.OrdinalIgnoreCase) Then
            ' XY plane
            Return {
            x * cosA - y * sinA,
            x * sinA + y * cosA,
            z
            }
        ElseIf plane.Equals("G18", StringComparison.OrdinalIgnoreCase) Then
            ' ZX plane
            Return {
            x * cosA + z * sinA,
            y,
            z * cosA - x * sinA
            }
        ElseIf plane.Equals("G19", StringComparison.OrdinalIgnoreCase) Then
            ' YZ plane
            Return {
            x,
            y * cosA - z * sinA,
            y * sinA + z * cosA
            }
        Else
            Throw New ArgumentException("Invalid plane specified.")
        End If
    End Function

    ''' <summary>
    ''' The output has one entry per word, not per line; a rotated move is one entry holding its command,
    ''' X and Y. With ForceG68, any G68/G69 in the file is dropped and produces no entry.
    ''' </summary>
    Public Function ProcessG68GCode(gcodeLines As List(Of String), Optional ForceG68 As Boolean = False, Optional RotatePointX As Double = 0.0, Optional RotatePointY As Double = 0.0, Optional RotateAngle As Double = 0.0) As List(Of String)
        ' Each line is split into words, which are handled in order. Plane and distance words
        ' update local state, and G68/G69 switch rotation. Other words are copied, or, for a move
        ' under rotation in G17, replaced by the rotated line.
        Dim processedLines As New List(Of String)
        Dim positionMode As Boolean = True ' True for G90, False for G91
        Dim selectedPlane As String = "G17"
        ' Rotation starts off unless forced; currentX/currentY are not reset here.
        rotationActive = ForceG68

        ' Forced rotation uses the given pivot and angle for the whole list.
        If ForceG68 Then
            rotationPoint = New PointF(CSng(RotatePointX), CSng(RotatePointY))
            rotationAngle = RotateAngle
        End If

        For i As Integer = 0 To gcodeLines.Count - 1
            Dim line As String = gcodeLines(i).Trim()

            ' Check for comments and tools in the line
            If line.StartsWith(";") OrElse line.StartsWith("(") OrElse line.StartsWith("T") Then Continue For

            ' Comment lines and lines starting with T were dropped just above, so they produce no
            ' entries.
            Dim words As New List(Of String)()
            Dim currentWord As String = ""
            For Each c As Char In line
                ' T, R and N are not split letters here, so "G68 X10 Y5 R30" gives "G68", "X10"
                ' and "Y5 R30".
                If "XYZABCFIJKMGPS".Contains(Char.ToUpper(c)) AndAlso currentWord.Length > 0 Then
                    words.Add(currentWord.Trim())
                    currentWord = ""
                End If
                currentWord &= c
            Next
            If currentWord.Length > 0 Then words.Add(currentWord.Trim())
            Dim lineRotated As Boolean = False

            ' Check for G68, G69, G90, G91, G17, G18, G19
            For Each word In words
                ' Normalize commands by removing leading zeros if they exist
                For Each prefix In {"M"c, "P"c, "G"c}
                    ' Leading zeros after M, P or G are stripped, so "G01" compares as "G1" and
                    ' "G00" as "G0".
                    If word.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso Not word.TrimStart("0"c).Equals(prefix.ToString(), StringComparison.OrdinalIgnoreCase) Then
                        Dim numberPart As String = word.Substring(1).TrimStart("0"c)
                        If numberPart = "" Then numberPart = "0"
                        word = $"{prefix}{numberPart}"
                        Exit For
                    End If
                Next
                Select Case word
                    Case "G17", "G18", "G19"
                        selectedPlane = word
                    Case "G90"
                        positionMode = True
                    Case "G91"
                        positionMode = False
                    Case "G68"
                        ' Under forced rotation, G68 and G69 words are dropped and the forced
                        ' settings stay.
                        If ForceG68 Then Continue For
                        rotationActive = True
                        ' Extract Rotation Point Code
                        rotationPoint = ExtractRotationPoint(line)
                        ' Point and angle come from the same line. X and Y default to 0, and a
                        ' missing R throws out of ProcessG68GCode.
                        rotationAngle = ExtractRotationAngle(line)
                    Case "G69"
                        If ForceG68 Then Continue For
                        rotationActive = False
                    Case Else
                        ' Process word with or without rotation
                        ' A rotated move takes its X and Y from the whole line, so the line's own X and Y
                        ' words are not added again.
                        If rotationActive AndAlso selectedPlane = "G17" AndAlso IsMovementCommand(word) Then
                            ' The whole line is re-emitted through ProcessMovementWithRotation as
                            ' one entry.
                            processedLines.Add(ProcessMovementWithRotation(line, positionMode))
                            lineRotated = True
                        ElseIf Not (lineRotated AndAlso (word.StartsWith("X") OrElse word.StartsWith("Y"))) Then
                            processedLines.Add(word)
                        End If
                End Select
            Next

        Next
        Return processedLines
    End Function
    Private Function IsMovementCommand(token As String) As Boolean
        ' Check if the token represents a movement command (e.g., G0, G1, G2, G3)
        Return token.StartsWith("G0") OrElse token.StartsWith("G1") OrElse token.StartsWith("G2") OrElse token.StartsWith("G3")
    End Function
    ''' <summary>
    ''' Returns the first "R" followed by a number anywhere in the line, in degrees as RotatePoint
    ''' expects. The match is case-sensitive.
    ''' </summary>
    Private Function ExtractRotationAngle(line As String) As Single
        ' Extract rotation angle from the G68 command
        Dim pattern As String = "R(-?\d+(\.\d+)?)"
        Dim found As Match = Regex.Match(line, pattern)
        If found.Success Then
            Return Convert.ToSingle(found.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        End If
        Throw New InvalidOperationException("Rotation angle not found in G68 command line.")
    End Function
    ''' <summary>
    ''' A G68 without X or Y rotates about 0 on that axis.
    ''' </summary>
    Private Function ExtractRotationPoint(line As String) As PointF
        ' Extract coordinates from the G68 command if present
        Dim x As Single = ExtractCoordinateOrDefault(line, "X", 0)
        Dim y As Single = ExtractCoordinateOrDefault(line, "Y", 0)
        Return New PointF(x, y)
    End Function
    ''' <summary>
    ''' Returns the G word at the start of the line, e.g. "G1" from "G1 X5". A line that starts
    ''' otherwise, such as with an N number, gives "".
    ''' </summary>
    Private Function ExtractCommand(line As String) As String
        ' Extract the motion command (G0, G1, G2, G3) from the start of the line
        Dim pattern As String = "^\s*(G\d+)"
        Dim found As Match = Regex.Match(line, pattern)
        If found.Success Then
            Return found.Groups(1).Value
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds the rotated line: the command at the line start, then the rotated X and Y for the
    ''' axes the line names, with at most three decimals. "G1 X10 Y0" with a 90° rotation about
    ''' (0,0) gives "G1 X0 Y10".
    ''' </summary>
    Private Function ProcessMovementWithRotation(line As String, absMode As Boolean) As String
        ' Handle both absolute and relative coordinates
        Dim command As String = ExtractCommand(line)
        Dim x As Single? = ExtractCoordinate(line, "X")
        Dim y As Single? = ExtractCoordinate(line, "Y")
        Dim newLine As String = command

        If rotationActive Then
            ' Adjust current positions based on G90 or G91
            Dim nextX As Single = (If(absMode, 0, currentX)) + If(x.HasValue, x.Value, 0)
            Dim nextY As Single = (If(absMode, 0, currentY)) + If(y.HasValue, y.Value, 0)

            ' Rotate the new position around the rotation point
            Dim rotatedPoint As PointF = RotatePoint(New PointF(nextX, nextY), rotationPoint, rotationAngle)
            ' The rotated point becomes the new current position.
            currentX = rotatedPoint.X
            currentY = rotatedPoint.Y

            ' Update the G-code line with the rotated coordinates
            If x.HasValue Then newLine &= $" X{rotatedPoint.X.ToString("0.###", Globalization.CultureInfo.InvariantCulture)}"
            If y.HasValue Then newLine &= $" Y{rotatedPoint.Y.ToString("0.###", Globalization.CultureInfo.InvariantCulture)}"

        Else
            ' Handle coordinates without rotation
            If x.HasValue Then
                currentX = If(absMode, x.Value, currentX + x.Value)
                newLine &= $" X{currentX.ToString("0.###", Globalization.CultureInfo.InvariantCulture)}"
            End If

            If y.HasValue Then
                currentY = If(absMode, y.Value, currentY + y.Value)
                newLine &= $" Y{currentY.ToString("0.###", Globalization.CultureInfo.InvariantCulture)}"
            End If
        End If

        Return newLine
    End Function
    Private Sub UpdateCurrentPosition(line As String)
        ' Extract X and Y coordinates (if present) and update current position
        Dim x As Single? = ExtractCoordinate(line, "X")
        Dim y As Single? = ExtractCoordinate(line, "Y")

        If currentMode = "G91" Then
            If x.HasValue Then currentX += x.Value
            If y.HasValue Then currentY += y.Value
        Else
            If x.HasValue Then currentX = x.Value
            If y.HasValue Then currentY = y.Value
        End If
    End Sub
    ''' <summary>
    ''' The first match of the letter followed by a number, read with the invariant culture.
    ''' </summary>
    Private Function ExtractCoordinate(line As String, coordinate As String) As Single?
        ' Extract the coordinate value (X or Y) from the line
        Dim pattern As String = coordinate & "(-?\d+(\.\d+)?)"
        Dim found = Regex.Match(line, pattern)
        If found.Success Then
            Return Convert.ToSingle(found.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        End If
        Return Nothing ' No coordinate found
    End Function
    ''' <summary>
    ''' Rotates point counter-clockwise by angle degrees about pivot in Double, then narrows to
    ''' Single: (2,1) about (1,1) by 90° gives (1,2).
    ''' </summary>
    Private Function RotatePoint(point As PointF, pivot As PointF, angle As Double) As PointF
        ' Convert angle from degrees to radians for rotation
        Dim rad As Double = angle * (Math.PI / 180.0)
        Dim cosTheta As Double = Math.Cos(rad)
        Dim sinTheta As Double = Math.Sin(rad)

        ' Translate the point relative to the pivot
        Dim translatedX As Double = point.X - pivot.X
        Dim translatedY As Double = point.Y - pivot.Y

        ' Perform the rotation
        Dim rotatedX As Double = cosTheta * translatedX - sinTheta * translatedY + pivot.X
        Dim rotatedY As Double = sinTheta * translatedX + cosTheta * translatedY + pivot.Y

        Return New PointF(CSng(rotatedX), CSng(rotatedY))
    End Function
    ''' <summary>
    ''' Same match as ExtractCoordinate, but returns defaultValue instead of Nothing when the letter
    ''' is absent.
    ''' </summary>
    Private Function ExtractCoordinateOrDefault(line As String, coordinate As String, defaultValue As Single) As Single
        ' Attempt to extract the coordinate from the line, return defaultValue if not found
        Dim pattern As String = coordinate & "(-?\d+(\.\d+)?)"
        Dim found As Match = Regex.Match(line, pattern)
        If found.Success Then
            Return Convert.ToSingle(found.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        End If
        Return defaultValue
    End Function
    Private Function CalculateAndRotateArcEndpointXY(x As Single, y As Single, ijk() As Single, arcMode As String, rotationPoint As PointF, rotationAngle As Single) As PointF
        ' Calculate the center of the arc
        Dim centerX As Single = x + ijk(0)
        Dim centerY As Single = y + ijk(1)

        ' Calculate the radius of the arc
        Dim radius As Single = Math.Sqrt(ijk(0) * ijk(0) + ijk(1) * ijk(1))

        ' Determine the starting angle of the arc
        Dim startAngle As Single = Math.Atan2(y - centerY, x - centerX)

        ' Calculate the ending angle based on the arc mode (G2/G3)
        Dim endAngle As Single
        If arcMode = "G2" Then
            endAngle = startAngle - Math.PI ' Clockwise
        Else
            endAngle = startAngle + Math.PI ' Counterclockwise
        End If

        ' Calculate the endpoint of the arc
        Dim endPoint As New PointF(centerX + radius * Math.Cos(endAngle), centerY + radius * Math.Sin(endAngle))

        RotatePoint(New PointF(centerX, centerY), rotationPoint, rotationAngle)
        ' Rotate the endpoint around the rotation point
        Return RotatePoint(endPoint, rotationPoint, rotationAngle)

    End Function
    ''' <summary>
    ''' Single-precision overload. ProcessMovementWithRotation passes the Double rotationAngle field
    ''' and so uses the Double overload above.
    ''' </summary>
    Private Function RotatePoint(point As PointF, pivot As PointF, angle As Single) As PointF
        ' Convert angle from degrees to radians for rotation
        Dim rad As Single = CSng(angle * (Math.PI / 180.0))
        Dim cosTheta As Single = Math.Cos(rad)
        Dim sinTheta As Single = Math.Sin(rad)

        ' Translate the point relative to the pivot
        Dim translatedX As Single = point.X - pivot.X
        Dim translatedY As Single = point.Y - pivot.Y

        ' Perform the rotation
        Dim rotatedX As Single = cosTheta * translatedX - sinTheta * translatedY + pivot.X
        Dim rotatedY As Single = sinTheta * translatedX + cosTheta * translatedY + pivot.Y

        Return New PointF(rotatedX, rotatedY)
    End Function

    ''' <summary>
    ''' Writes a millimetre header with feed and speed, then one helical pass per numberOfPasses.
    ''' Each pass is a full counter-clockwise turn about (0,0) made of 72 five-degree G3 arcs on a
    ''' circle of radius pitch/2. Z falls linearly to that pass's depth, then a G1 returns to Z0.
    ''' </summary>
    Public Function GenerateThreadMillGCode(thread As ThreadType, totalDepth As Double, numberOfPasses As Integer, RPM As Double, feedRate As Double) As String
        ' Thread pitch mapping for metric coarse threads (60 degree profile).
        ' Simple helical G3 moves only.
        Dim pitch As Double
        Select Case thread
            Case ThreadType.M1 : pitch = 0.25
            Case ThreadType.M2 : pitch = 0.4
            Case ThreadType.M3 : pitch = 0.5
            Case ThreadType.M4 : pitch = 0.7
            Case ThreadType.M5 : pitch = 0.8
            Case ThreadType.M6 : pitch = 1.0
            Case ThreadType.M8 : pitch = 1.25
            Case ThreadType.M10 : pitch = 1.5
            Case ThreadType.M12 : pitch = 1.75
            Case ThreadType.M14 : pitch = 2.0
            Case ThreadType.M16 : pitch = 2.0
            Case ThreadType.M18 : pitch = 2.5
            Case ThreadType.M20 : pitch = 2.5
        End Select

        Dim gcode As String = ""
        gcode &= "G21 ; Set units to millimeters" & Environment.NewLine
        gcode &= "G17 ; Select XY plane" & Environment.NewLine
        gcode &= FormattableString.Invariant($"F{feedRate} ; Set feed rate") & Environment.NewLine
        gcode &= FormattableString.Invariant($"S{RPM} ; Set spindle speed") & Environment.NewLine
        gcode &= "G0 Z0 ; Move to safe height" & Environment.NewLine

        ' The helix radius is half the pitch: M6 with pitch 1 gives 0.5.
        Dim threadDepth As Double = pitch / 2 ' Assuming basic thread profile
        ' Each pass goes deeper by totalDepth / numberOfPasses: a depth of 3 over 3 passes bottoms
        ' at −1, −2 and −3.
        Dim depthPerPass As Double = totalDepth / numberOfPasses

        ' Every pass starts again from Z0, since the previous pass ends with a G1 back to Z0.
        For pass As Integer = 1 To numberOfPasses
            Dim currentZ As Double = -pass * depthPerPass
            Dim stepover As Double = depthPerPass / 360
            Dim radius As Double = threadDepth

            ' Move to start position at the edge of the major diameter
            gcode &= FormattableString.Invariant($"G0 X{-radius} Y0 ; Position to start of helix") & Environment.NewLine

            ' One turn around (0,0) in 5 degree helical steps, Z falling from 0 to currentZ.
            For angle As Integer = 0 To 359 Step 5
                ' Z drops linearly with the angle: on pass 2 of that example, the first step ends
                ' at −2 × 5/360 ≈ −0.0278 and the last at −2.
                Dim zIncrement As Double = (currentZ * ((angle + 5) / 360))
                ' Angles are offset by 180°, so the turn starts at (−radius, 0), the point the G0
                ' above moves to.
                Dim fromAngle As Double = Math.PI * (180 + angle) / 180, toAngle As Double = Math.PI * (185 + angle) / 180
                ' I/J point from the current point back to (0,0), the centre of every step.
                ' Numbers use the invariant culture with up to four decimals.
                gcode &= FormattableString.Invariant($"G3 X{radius * Math.Cos(toAngle):0.####} Y{radius * Math.Sin(toAngle):0.####} Z{zIncrement:0.####} I{-radius * Math.Cos(fromAngle):0.####} J{-radius * Math.Sin(fromAngle):0.####} ; Counterclockwise helix") & Environment.NewLine
            Next

            ' After each pass the tool feeds back up to Z0 at the same XY before the next pass.
            gcode &= "G1 Z0 ; Return to safe height" & Environment.NewLine
        Next

        gcode &= "G0 Z0 ; Return to safe height" & Environment.NewLine
        Return gcode
    End Function

    ''' <summary>
    ''' Emits G99, a rapid to (majorDiameter/2, 0) above the start height, and a plunge to depth/2
    ''' at plungeFeedRate. A loop then alternates G02 and G03 full circles at feedRate, each ending
    ''' back at (majorDiameter/2, 0), and the program closes with a rapid to Z10.
    ''' </summary>
    Public Function GenerateThreadMillingGCode(toolDiameter As Double, majorDiameter As Double, minorDiameter As Double, pitch As Double, length As Double, depth As Double, feedRate As Double, plungeFeedRate As Double) As String
        Dim sb As New System.Text.StringBuilder()
        Dim helicalRadius As Double = (majorDiameter - minorDiameter) / 2
        Dim helicalDepth As Double = depth / 2
        ' The rapid approach height is half the depth plus the tool radius.
        Dim retractHeight As Double = helicalDepth + (toolDiameter / 2)

        ' Start code
        sb.AppendLine("G99")
        sb.AppendLine(FormattableString.Invariant($"G00 X{majorDiameter / 2} Y0 Z{retractHeight:F2}"))
        sb.AppendLine(FormattableString.Invariant($"G01 F{plungeFeedRate} Z{helicalDepth:F2}"))

        For i As Integer = 0 To length / pitch
            ' Clockwise circle at the height reached
            sb.AppendLine(FormattableString.Invariant($"G02 F{feedRate} X{majorDiameter / 2} Y0 I{helicalRadius} J0 Z{helicalDepth + pitch * i:F2}"))

            ' Counterclockwise helical move up by one pitch
            sb.AppendLine(FormattableString.Invariant($"G03 F{feedRate} X{majorDiameter / 2} Y0 I{-helicalRadius} J0 Z{helicalDepth + pitch * (i + 1):F2}"))
        Next

        ' Safety
        sb.AppendLine($"G00 Z10")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Metric sizes known to GenerateThreadMillGCode; the pitch comes from its Select Case, not
    ''' from the enum values.
    ''' </summary>
    Public Enum ThreadType
        M1
        M2
        M3
        M4
        M5
        M6
        M8
        M10
        M12
        M14
        M16
        M18
        M20
    End Enum

End Class
