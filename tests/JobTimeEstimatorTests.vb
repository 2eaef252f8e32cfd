Imports RalleLor
Imports Xunit

''' <summary>
''' Figures are worked by hand from the default limits: 250 mm/s² on X and Y, 5000 mm/min caps,
''' junction deviation 0.01 mm.
''' </summary>
Public Class JobTimeEstimatorTests

    Private Shared Function Secs(ParamArray lines As String()) As Double
        Return JobTimeEstimator.EstimateSeconds(lines, New MotionLimits())
    End Function

    <Fact>
    Public Sub EstimateSecondsIsTheSumOfTheLineSeconds()
        ' 10 mm at 3000 mm/min (50 mm/s) and 250 mm/s²: 5 mm up, 5 mm down, 0.4 s.
        Dim lines = {"(setup)", "G1 X10 F3000", "G4 P0.5"}
        Dim perLine = JobTimeEstimator.EstimateLineSeconds(lines, New MotionLimits())
        Assert.Equal(3, perLine.Length)
        Assert.Equal(0.0, perLine(0))
        Assert.Equal(0.4, perLine(1), 9)
        Assert.Equal(0.5, perLine(2), 9)
        Assert.Equal(0.9, JobTimeEstimator.EstimateSeconds(lines, New MotionLimits()), 9)
        Assert.Empty(JobTimeEstimator.EstimateLineSeconds(Nothing))
    End Sub

    <Fact>
    Public Sub PlannerShapesEachMove()
        ' Too short to reach 50 mm/s: peak² = 250 * 4 = 1000, 2 * 31.62 / 250 s.
        Assert.Equal(0.252982, Secs("G1 X4 F3000"), 6)
        ' A square corner is entered at v² = 353.55 * 0.01 * 2.414 = 8.536 (mm/s)², not at rest.
        Assert.Equal(0.777310, Secs("G1 X10 F3000", "G1 Y10"), 6)
        ' G20: 1 inch at 100 in/min is 25.4 mm at 42.33 mm/s.
        Assert.Equal(0.769333, Secs("G20", "G1 X1 F100"), 6)
    End Sub

    <Fact>
    Public Sub ToolAndSpindleChangesForceAStop()
        ' Two collinear moves run through at 50 mm/s: 0.3 s each.
        Assert.Equal(0.6, Secs("G1 X10 F3000", "G1 X20"), 9)
        Assert.Equal(0.8, Secs("G1 X10 F3000", "T2", "G1 X20"), 9)
        Assert.Equal(0.8, Secs("G1 X10 F3000", "M3", "G1 X20"), 9)
        Assert.Equal(0.8, Secs("M3 S1000", "G1 X10 F3000", "S2000", "G1 X20"), 9)
        ' In laser mode an S change does not stop; M4 switches laser mode on.
        Dim laser As New MotionLimits With {.LaserMode = True}
        Assert.Equal(0.6, JobTimeEstimator.EstimateSeconds({"M3 S1000", "G1 X10 F3000", "S2000", "G1 X20"}, laser), 9)
        Assert.Equal(0.6, Secs("M4 S1000", "G1 X10 F3000", "S2000", "G1 X20"), 9)
    End Sub

    <Fact>
    Public Sub ArcsAreTimedAlongTheirLength()
        ' A quarter arc of radius 10 becomes 39 chords (15.7069 mm); at 1 mm/s the ramps add 0.004 s.
        Dim byIJ = JobTimeEstimator.EstimateLineSeconds({"G92 X10 Y0", "G3 X0 Y10 I-10 J0 F60"}, New MotionLimits())
        Assert.Equal(0.0, byIJ(0))
        Assert.Equal(15.711, byIJ(1), 3)
        Assert.Equal(15.711, Secs("G92 X10 Y0", "G3 X0 Y10 R10 F60"), 3)
        ' The straight chord, accelerating at 250 / 0.707 = 353.6 mm/s², takes 14.1421 + 1 / 353.6 s.
        Assert.Equal(14.145, Secs("G92 X10 Y0", "G1 X0 Y10 F60"), 3)
    End Sub

    <Fact>
    Public Sub MissingLimitsFallBackToCurrent()
        Dim saved = MotionLimits.Current
        Try
            MotionLimits.Current = New MotionLimits With {.AccelX = 1000}
            ' 1.25 mm up and down at 1000 mm/s², 7.5 mm cruise: 0.1 + 0.15 s.
            Assert.Equal(0.25, JobTimeEstimator.EstimateSeconds({"G1 X10 F3000"}), 9)
        Finally
            MotionLimits.Current = saved
        End Try
    End Sub
End Class
