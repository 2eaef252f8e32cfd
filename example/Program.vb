Imports System.IO
Imports C3DAI
Imports RalleLor

' Usage: Example.exe job.nc [machine-id]
Module Program
    Function Main(args As String()) As Integer
        ' Exit code 2 marks a call without a job path, and a finished run returns 0.
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Example.exe job.nc [machine-id]")
            Return 2
        End If

        ' The machine as the Job Setup picker chooses it: the given id, else the last one, else the first.
        Dim machines = MachineLibrary.LoadAll()
        ' FindById gives Nothing for an empty or unknown id, so the If chain falls through to the
        ' stored last id and then to machines(0). As the library tests show, LoadAll returns the
        ' catalogue machines even when there is no store file.
        Dim machine = If(MachineLibrary.FindById(machines, If(args.Length > 1, args(1), "")),
                         If(MachineLibrary.FindById(machines, MachineLibrary.GetLastMachineId()), machines(0)))
        ' Storing the choice makes the next run without an id pick the same machine.
        MachineLibrary.SetLastMachineId(machine.Id)
        Console.WriteLine($"Machine: {machine.Name} ({machine.JobTypesText()})")

        Dim gcode = File.ReadAllText(args(0))
        ' Dropping CR makes CRLF and LF files split alike. The raw text goes to GetMaxSizeRect,
        ' and the line list goes to ContainsArcs and the estimator.
        Dim lines = gcode.Replace(vbCr, "").Split(vbLf).ToList()
        Dim tools As New GTools()
        Dim rect = tools.GetMaxSizeRect(gcode)
        Console.WriteLine($"Job: X {rect.Left} to {rect.Right}, Y {rect.Top} to {rect.Bottom}")
        Console.WriteLine($"Arcs: {If(tools.ContainsArcs(lines), "yes", "no")}")
        ' The estimate uses the chosen machine's limits, so the same file can time differently on
        ' another machine.
        Dim seconds = JobTimeEstimator.EstimateSeconds(lines, machine.ToMotionLimits())
        Console.WriteLine($"Estimated time: {seconds:0.0} s")

        If AiSettings.MigrateOpusDefaultOnce() Then
            Console.WriteLine(AiSettings.OpusMoveTitle & ": " & AiSettings.OpusMoveNotice)
        End If
        Dim ai = AiSettings.Load()
        Console.WriteLine($"AI assistant: {ai.DefaultProvider}, model {ai.ClaudeModel}, effort {ai.ClaudeEffort}")
        Return 0
    End Function
End Module
