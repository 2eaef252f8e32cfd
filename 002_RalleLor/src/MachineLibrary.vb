Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' One machine's build envelope and capabilities, as one entry in the Job Setup machine picker.
'''
''' Factory machines (Id begins with "selrodex-") ship in a fixed catalogue. The user can edit
''' those (for example to change the laser) or add their own (Id begins with "user-"). Only
''' edited factory machines and the user's own machines are persisted. Factory entries that
''' still equal their shipped defaults are not written, so untouched factory machines keep
''' being filled from the catalogue.
'''
''' Each machine is stored as one compact text line:
'''
'''   v1|id=selrodex-qb2v2-1000x1000|name=QB2 V2 1000x1000|details=...|router=1|laser=1|plasma=1|
'''         knife=1|wx=770|wy=770|wz=120|fxy=7000|fz=1500|axy=250|az=250|shank=7
'''
''' Text values are URI-escaped. Numbers carry no separators (culture-invariant "0.####").
''' Unknown or missing fields are left at their defaults.
''' </summary>
Public NotInheritable Class MachineDef

    ''' <summary>Stable id — "selrodex-" for shipped machines, "user-" for yours.</summary>
    Public Property Id As String = ""

    Public Property Name As String = ""

    ''' <summary>Short description shown in the picker / editor.</summary>
    Public Property Details As String = ""

#Region "Job-type capabilities — which job types this machine can run."

    Public Property RunsRouter As Boolean
    Public Property RunsLaser As Boolean
    Public Property RunsPlasma As Boolean
    Public Property RunsKnife As Boolean

#End Region

#Region "Build envelope + motion limits — seed the job's Dynamics on selection."

    ''' <summary>Usable work-area X (mm).</summary>
    Public Property WorkX As Double
    Public Property WorkY As Double
    Public Property WorkZ As Double

    ''' <summary>Max rapid / cutting feed (mm per minute) — XY.</summary>
    Public Property MaxFeedXY As Double
    ''' <summary>Max feed along Z (mm per minute).</summary>
    Public Property MaxFeedZ As Double
    ''' <summary>Accel (mm/s²) — XY.</summary>
    Public Property AccelXY As Double
    ''' <summary>Accel (mm/s²) along Z.</summary>
    Public Property AccelZ As Double

    ''' <summary>
    ''' Largest router end-mill shank the machine's collet chuck holds (mm). For example, a
    ''' machine with a 7 mm maximum shank can't hold a 1/2-inch (12.7 mm) bit. 0 = unknown.
    ''' </summary>
    Public Property MaxShankMm As Double

#End Region

    Public ReadOnly Property IsFactory As Boolean
        Get
            ' The prefix match is ordinal and case-sensitive, so an id starting "Selrodex-" is
            ' not a factory machine.
            Return Id IsNot Nothing AndAlso Id.StartsWith(MachineLibrary.FactoryPrefix, StringComparison.Ordinal)
        End Get
    End Property

    Public Function Clone() As MachineDef
        ' A shallow copy is enough because every field is a String, Boolean or Double.
        Return CType(MemberwiseClone(), MachineDef)
    End Function

    Public Function SameValues(other As MachineDef) As Boolean
        If other Is Nothing Then Return False
        ' Compares the encoded text, so values that round to the same 4 decimals count as
        ' equal, as do negative, NaN or infinite numbers, which all encode as 0. Id and names
        ' are included, so two machines with different ids are never equal.
        Return String.Equals(Me.Encode(), other.Encode(), StringComparison.Ordinal)
    End Function

    Public Function RunsJobType(jobTypeText As String) As Boolean
        Select Case If(jobTypeText, "")
            Case "Router" : Return RunsRouter
            Case "Laser" : Return RunsLaser
            Case "Plasma" : Return RunsPlasma
            Case "Pen / Knife" : Return RunsKnife
            ' An empty, null or unrecognised job-type text is accepted by every machine. The
            ' matched texts must equal those the Job Setup uses, including the spaced "Pen /
            ' Knife".
            Case Else : Return True
        End Select
    End Function

    Public Function JobTypesText() As String
        Dim parts = New List(Of String)()
        If RunsRouter Then parts.Add("Router")
        If RunsLaser Then parts.Add("Laser")
        If RunsPlasma Then parts.Add("Plasma")
        If RunsKnife Then parts.Add("Pen / Knife")
        ' Gives a fixed order, or "" when the machine runs no job type.
        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' Project the machine's motion limits onto a new <see cref="MotionLimits"/> instance,
    ''' so picking a machine seeds the job's Dynamics.
    ''' </summary>
    Public Function ToMotionLimits() As MotionLimits
        Dim ml = New MotionLimits()
        ' A limit of 0 (unknown) leaves the MotionLimits default in place rather than writing
        ' zero.
        If MaxFeedXY > 0 Then
            ml.MaxRateX = MaxFeedXY
            ml.MaxRateY = MaxFeedXY
        End If
        If MaxFeedZ > 0 Then ml.MaxRateZ = MaxFeedZ
        If AccelXY > 0 Then
            ml.AccelX = AccelXY
            ml.AccelY = AccelXY
        End If
        If AccelZ > 0 Then ml.AccelZ = AccelZ
        ' Laser mode is set only for laser-only machines. A router that also runs a laser,
        ' such as the QB2, gets LaserMode False.
        ml.LaserMode = (RunsLaser AndAlso Not RunsRouter AndAlso Not RunsPlasma AndAlso Not RunsKnife)
        Return ml
    End Function

    Public Function Encode() As String
        Dim sb = New StringBuilder("v1")
        ' SameValues compares this text, so field order and formatting must stay the same for
        ' equality to hold.
        AddPair(sb, "id", Id)
        AddPair(sb, "name", Name)
        AddPair(sb, "details", Details)
        AddPair(sb, "router", If(RunsRouter, "1", "0"))
        AddPair(sb, "laser", If(RunsLaser, "1", "0"))
        AddPair(sb, "plasma", If(RunsPlasma, "1", "0"))
        AddPair(sb, "knife", If(RunsKnife, "1", "0"))
        AddPair(sb, "wx", Num(WorkX))
        AddPair(sb, "wy", Num(WorkY))
        AddPair(sb, "wz", Num(WorkZ))
        AddPair(sb, "fxy", Num(MaxFeedXY))
        AddPair(sb, "fz", Num(MaxFeedZ))
        AddPair(sb, "axy", Num(AccelXY))
        AddPair(sb, "az", Num(AccelZ))
        AddPair(sb, "shank", Num(MaxShankMm))
        Return sb.ToString()
    End Function

    Public Shared Function Decode(text As String) As MachineDef
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim parts = text.Split("|"c)
        ' Only the exact tag "v1" is accepted. Any other tag, or a line with no fields, yields
        ' Nothing.
        If parts.Length < 2 OrElse parts(0) <> "v1" Then Return Nothing
        Dim m = New MachineDef()
        For i = 1 To parts.Length - 1
            Dim s = parts(i)
            Dim eq = s.IndexOf("="c)
            ' Pieces with no key are skipped. The value is everything after the first "=".
            ' Splitting on "|" is sound because AddPair escapes "|" and "=" inside values.
            If eq <= 0 Then Continue For
            Dim k = s.Substring(0, eq)
            Dim v As String
            Try
                ' If unescaping one field fails, only that field is skipped, and it keeps its
                ' default.
                v = Uri.UnescapeDataString(s.Substring(eq + 1))
            Catch
                Continue For
            End Try
            Select Case k
                Case "id" : m.Id = v
                Case "name" : m.Name = v
                Case "details" : m.Details = v
                Case "router" : m.RunsRouter = (v = "1")
                Case "laser" : m.RunsLaser = (v = "1")
                Case "plasma" : m.RunsPlasma = (v = "1")
                Case "knife" : m.RunsKnife = (v = "1")
                Case "wx" : m.WorkX = ParseNum(v)
                Case "wy" : m.WorkY = ParseNum(v)
                Case "wz" : m.WorkZ = ParseNum(v)
                Case "fxy" : m.MaxFeedXY = ParseNum(v)
                Case "fz" : m.MaxFeedZ = ParseNum(v)
                Case "axy" : m.AccelXY = ParseNum(v)
                Case "az" : m.AccelZ = ParseNum(v)
                Case "shank" : m.MaxShankMm = ParseNum(v)
            End Select
        Next
        ' A line with no id is discarded. A missing name falls back to the id.
        If String.IsNullOrEmpty(m.Id) Then Return Nothing
        If String.IsNullOrEmpty(m.Name) Then m.Name = m.Id
        Return m
    End Function

    Private Shared Sub AddPair(sb As StringBuilder, key As String, value As String)
        ' A null value is written as an empty field. Escaping keeps "|" and "=" out of the
        ' text.
        sb.Append("|"c).Append(key).Append("="c).Append(Uri.EscapeDataString(If(value, "")))
    End Sub

    Private Shared Function Num(v As Double) As String
        ' Bad numbers are stored as 0. "0.####" rounds to 4 decimals and has no group
        ' separator, so 12.70004 is written as "12.7" and 1234.5 as "1234.5".
        If Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v < 0 Then v = 0
        Return v.ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ParseNum(s As String) As Double
        Dim v As Double
        ' Unparseable, zero, negative, infinite and NaN values all read as 0, the "unknown"
        ' value, because NaN > 0 is False.
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, v) AndAlso v > 0 AndAlso Not Double.IsInfinity(v) Then Return v
        Return 0
    End Function

End Class

''' <summary>
''' The machine library — the persistent store behind the Job Setup "select machine" picker.
''' It layers the user's edits and additions over the shipped factory catalogue and remembers
''' which machine was last selected, so the choice survives restarts and is the default next
''' time. It also remembers a default job type per machine.
''' </summary>
Public Module MachineLibrary

    Public Const FactoryPrefix As String = "selrodex-"
    Public Const UserPrefix As String = "user-"

    ''' <summary>
    ''' Override the store path. Empty (default) = the real file under the per-user AppData
    ''' directory.
    ''' </summary>
    Public Property StorePathOverride As String = ""

    Public ReadOnly Property StorePath As String
        Get
            ' Any non-empty override is used as given.
            If Not String.IsNullOrEmpty(StorePathOverride) Then Return StorePathOverride
            ' The default path is the SELRODEX folder under the roaming AppData folder, file
            ' machines.cfg.
            Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SELRODEX"), "machines.cfg")
        End Get
    End Property

    ''' <summary>
    ''' Factory catalogue seeds (shipped defaults).
    ''' </summary>
    Public Function FactoryMachines() As List(Of MachineDef)
        ' A new list of new instances is built on each call, so callers can change entries
        ' without altering the catalogue.
        Return New List(Of MachineDef) From {
            Router("selrodex-qb2v2-1000x1000", "QB2 V2 1000x1000",
                   "1.5 kW air-cooled spindle, ER11 collet (7 mm max shank), Invertek VFD, NightHawk controller. Optional 15 W laser or plasma torch.",
                   770, 770, 120, 7000, 1500, 250, 250, 7.0, laser:=True, plasma:=True),
            Router("selrodex-qb2v2-1000x1500", "QB2 V2 1000x1500",
                   "1.5 kW air-cooled spindle, ER11 collet (7 mm max shank), Invertek VFD, NightHawk controller. Optional 15 W laser or plasma torch.",
                   770, 1250, 120, 7000, 1500, 250, 250, 7.0, laser:=True, plasma:=True),
            Router("selrodex-qb2v2-1500x1500", "QB2 V2 1500x1500",
                   "1.5 kW air-cooled spindle, ER11 collet (7 mm max shank), Invertek VFD, NightHawk controller. Optional 15 W laser or plasma torch.",
                   1270, 1250, 120, 7000, 1500, 250, 250, 7.0, laser:=True, plasma:=True),
            Router("selrodex-metalstormv2-800x1200", "Metal Storm V2 800x1200",
                   "2.2 kW air-cooled spindle, ER20 collet, Invertek VFD, NightHawk controller, 25 mm rails, 20 mm ball screws.",
                   1220, 820, 165, 7000, 1500, 250, 250, 13.0),
            Router("selrodex-metalstormv2-1200x1200", "Metal Storm V2 1200x1200",
                   "2.2 kW air-cooled spindle, ER20 collet, Invertek VFD, NightHawk controller, 25 mm rails, 20 mm ball screws.",
                   1220, 1220, 165, 7000, 1500, 250, 250, 13.0),
            Router("selrodex-ub36-500x750", "Ultimate Bee 500x750 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   273, 512, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            Router("selrodex-ub36-750x750", "Ultimate Bee 750x750 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   523, 512, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            Router("selrodex-ub36-750x1000", "Ultimate Bee 750x1000 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   523, 762, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            Router("selrodex-ub36-1000x1000", "Ultimate Bee 1000x1000 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   773, 762, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            Router("selrodex-ub36-1000x1500", "Ultimate Bee 1000x1500 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   773, 1262, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            Router("selrodex-ub36-1500x1500", "Ultimate Bee 1500x1500 (36 V)",
                   "1.5 kW air-cooled spindle, ER11 collet, NightHawk controller at 36 V. Optional 15 W or 30 W laser.",
                   1273, 1262, 120, 7000, 1500, 250, 250, 7.0, laser:=True),
            New MachineDef() With {.Id = "selrodex-laser-650x500", .Name = "Laser engraver 650x500",
                                   .Details = "15 W or 30 W diode laser, NightHawk Scribe controller.",
                                   .RunsLaser = True, .WorkX = 650, .WorkY = 500}
        }
    End Function

    Private Function Router(id As String, name As String, details As String, wx As Double, wy As Double, wz As Double,
                            fxy As Double, fz As Double, axy As Double, az As Double, shank As Double,
                            Optional laser As Boolean = False, Optional plasma As Boolean = False) As MachineDef
        ' Every router entry can also run router and knife jobs. Laser and plasma depend on
        ' the arguments.
        Return New MachineDef() With {.Id = id, .Name = name, .Details = details,
                                      .RunsRouter = True, .RunsLaser = laser, .RunsPlasma = plasma, .RunsKnife = True,
                                      .WorkX = wx, .WorkY = wy, .WorkZ = wz,
                                      .MaxFeedXY = fxy, .MaxFeedZ = fz, .AccelXY = axy, .AccelZ = az,
                                      .MaxShankMm = shank}
    End Function

    Public Function FactoryDefault(id As String) As MachineDef
        ' Rebuilds the whole catalogue on each call, and WriteStore calls it once per factory
        ' machine.
        For Each m In FactoryMachines()
            If String.Equals(m.Id, id, StringComparison.Ordinal) Then Return m
        Next
        Return Nothing
    End Function

    Public Function NewUserId() As String
        ' The "N" format gives 32 hex digits with no hyphens, so the id needs no escaping.
        Return UserPrefix & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' The machine list for the picker/editors: every factory machine (the user's edit applied
    ''' for any id the file holds an edit for; shipped default otherwise), followed by the
    ''' user's own machines.
    ''' </summary>
    Public Function LoadAll() As List(Of MachineDef)
        ' Only the machine lines are needed here. The last id and job types are read and
        ' discarded.
        Dim ignoredLast As String = Nothing : Dim ignoredJobTypes As Dictionary(Of String, String) = Nothing
        Dim fromFile = If(ReadStore(ignoredLast, ignoredJobTypes), New List(Of MachineDef)())
        Dim result = New List(Of MachineDef)()
        For Each factory In FactoryMachines()
            ' A stored edit replaces the whole factory entry. Fields are not merged.
            Dim stored = FindById(fromFile, factory.Id)
            result.Add(If(stored, factory))
        Next
        For Each m In fromFile
            ' Factory-prefixed ids found only in the file, with no catalogue entry, are never
            ' listed here, although SaveAll keeps them in the file. Any other id is listed,
            ' with or without the "user-" prefix, and only once.
            If Not m.IsFactory AndAlso FindById(result, m.Id) Is Nothing Then result.Add(m)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Persist the machine list. Factory machines that still equal their shipped defaults are
    ''' not written, so the file only ever holds genuine edits. The last selected machine and
    ''' the per-machine default job types already in the file are kept.
    ''' </summary>
    Public Function SaveAll(machines As IEnumerable(Of MachineDef)) As Boolean
        Dim lastId As String = Nothing : Dim jobTypes As Dictionary(Of String, String) = Nothing
        ' The file is read first so the last id and job types carry over into the rewrite.
        Dim existing = ReadStore(lastId, jobTypes)
        ' A store that could not be read is not overwritten.
        If existing Is Nothing Then Return False
        Dim toWrite = New List(Of MachineDef)()
        If machines IsNot Nothing Then
            toWrite.AddRange(machines)
        End If
        ' Stored factory-prefixed machines that are no longer in the shipped catalogue and were
        ' not passed in are kept, so saving the list never drops them.
        For Each m In existing
            ' Leaving a user machine or a factory edit out of the list passed in removes it
            ' from the file. A removed factory edit falls back to the shipped default. Only
            ' stored factory-prefixed ids that the catalogue no longer knows survive being
            ' left out.
            If m IsNot Nothing AndAlso m.IsFactory AndAlso FactoryDefault(m.Id) Is Nothing AndAlso FindById(toWrite, m.Id) Is Nothing Then
                toWrite.Add(m)
            End If
        Next
        ' alreadyFiltered False makes WriteStore drop factory entries that equal the
        ' catalogue.
        Return WriteStore(toWrite, lastId, jobTypes, alreadyFiltered:=False)
    End Function

    Public Function GetLastMachineId() As String
        Dim lastId As String = Nothing : Dim jobTypes As Dictionary(Of String, String) = Nothing
        ReadStore(lastId, jobTypes)
        Return If(lastId, "")
    End Function

    Public Sub SetLastMachineId(id As String)
        Dim lastId As String = Nothing : Dim jobTypes As Dictionary(Of String, String) = Nothing
        ' The machines are written back exactly as read, because the file already holds only
        ' edits and user machines. Setting the last id rewrites the whole file but never
        ' changes its machine or job-type lines.
        Dim all = ReadStore(lastId, jobTypes)
        If all IsNot Nothing Then WriteStore(all, If(id, ""), jobTypes, alreadyFiltered:=True)
    End Sub

    ''' <summary>Per-machine remembered job type (machine id → Job Setup job-type text).
    ''' "" when unset.</summary>
    Public Function GetDefaultJobType(id As String) As String
        ' An empty or null id has no entry, so it returns "" without reading the file.
        If String.IsNullOrEmpty(id) Then Return ""
        Dim lastId As String = Nothing : Dim jobTypes As Dictionary(Of String, String) = Nothing
        ReadStore(lastId, jobTypes)
        Dim jt As String = Nothing
        If jobTypes.TryGetValue(id, jt) Then Return jt
        Return ""
    End Function

    ''' <summary>Remember (or, with "", forget) a machine's default job type. The file is only
    ''' rewritten when the value changes.</summary>
    Public Sub SetDefaultJobType(id As String, jobTypeText As String)
        If String.IsNullOrEmpty(id) Then Return
        Dim lastId As String = Nothing : Dim jobTypes As Dictionary(Of String, String) = Nothing
        Dim all = ReadStore(lastId, jobTypes)
        If all Is Nothing Then Return
        ' The text is trimmed, so a whitespace-only value clears the entry.
        Dim value = If(jobTypeText, "").Trim()
        Dim prior As String = Nothing
        ' An unchanged value, or removing a type that was never set, returns without touching
        ' the file.
        If jobTypes.TryGetValue(id, prior) AndAlso prior = value Then Return
        If value = "" Then
            If Not jobTypes.Remove(id) Then Return
        Else
            jobTypes(id) = value
        End If
        WriteStore(all, lastId, jobTypes, alreadyFiltered:=True)
    End Sub

    Public Function FindById(machines As IEnumerable(Of MachineDef), id As String) As MachineDef
        If machines Is Nothing OrElse String.IsNullOrEmpty(id) Then Return Nothing
        For Each m In machines
            If m IsNot Nothing AndAlso String.Equals(m.Id, id, StringComparison.Ordinal) Then Return m
        Next
        Return Nothing
    End Function

#Region "Store codec — per-user text file with last=<id>, jobtype=<id>|<text> and machine=<machine.Encode()> lines"

    Private Function ReadStore(ByRef lastId As String, ByRef jobTypes As Dictionary(Of String, String)) As List(Of MachineDef)
        Dim result = New List(Of MachineDef)()
        lastId = ""
        ' Machine ids in job-type keys are case-sensitive. The line keys "last", "machine" and
        ' "jobtype" are matched ignoring case.
        jobTypes = New Dictionary(Of String, String)(StringComparer.Ordinal)
        Try
            ' A missing file gives an empty list, an empty last id and no job types.
            If Not File.Exists(StorePath) Then Return result
            For Each rawLine In File.ReadAllLines(StorePath, Encoding.UTF8)
                Dim eq = rawLine.IndexOf("="c)
                ' Lines with no "=", such as the "#" header, are skipped. Unknown keys are
                ' ignored as well.
                If eq <= 0 Then Continue For
                Dim key = rawLine.Substring(0, eq).Trim()
                Dim value = rawLine.Substring(eq + 1).Trim()
                ' If "last" appears more than once, the last one wins.
                If String.Equals(key, "last", StringComparison.OrdinalIgnoreCase) Then
                    lastId = value
                ElseIf String.Equals(key, "machine", StringComparison.OrdinalIgnoreCase) Then
                    Dim m = MachineDef.Decode(value)
                    ' a machine is never listed twice (first wins), whatever the file holds.
                    If m IsNot Nothing AndAlso FindById(result, m.Id) Is Nothing Then result.Add(m)
                ElseIf String.Equals(key, "jobtype", StringComparison.OrdinalIgnoreCase) Then
                    ' per-machine default job type: value is "<machineid>|<uri-escaped type text>".
                    Dim bar = value.IndexOf("|"c)
                    ' The machine id before the bar must be non-empty. Both parts are escaped,
                    ' so an id containing "|" still splits correctly.
                    If bar > 0 Then
                        Try
                            Dim mid = Uri.UnescapeDataString(value.Substring(0, bar))
                            Dim jtText = Uri.UnescapeDataString(value.Substring(bar + 1)).Trim()
                            ' Repeated jobtype lines for one id overwrite each other, so the
                            ' last one wins. Repeated machine lines keep the first.
                            If mid <> "" AndAlso jtText <> "" Then jobTypes(mid) = jtText
                        Catch
                        End Try
                    End If
                End If
            Next
        Catch
            ' A file that exists but cannot be read gives Nothing, so no caller writes over it.
            Return Nothing
        End Try
        Return result
    End Function

    Private Function WriteStore(machines As IEnumerable(Of MachineDef), lastId As String, jobTypes As Dictionary(Of String, String), Optional alreadyFiltered As Boolean = False) As Boolean
        Try
            Dim sb = New StringBuilder()
            sb.AppendLine("# SELRODEX machines (Design Suite machine picker). Edited SELRODEX machines and your own machines, one per line.")
            ' The line is written even when empty. "last=" reads back as "".
            sb.AppendLine("last=" & lastId)
            If jobTypes IsNot Nothing Then
                For Each jt In jobTypes
                    If Not String.IsNullOrEmpty(jt.Key) AndAlso Not String.IsNullOrEmpty(jt.Value) Then
                        sb.AppendLine("jobtype=" & Uri.EscapeDataString(jt.Key) & "|" & Uri.EscapeDataString(jt.Value))
                    End If
                Next
            End If
            If machines IsNot Nothing Then
                For Each m In machines
                    If m Is Nothing OrElse String.IsNullOrEmpty(m.Id) Then Continue For
                    If m.IsFactory AndAlso Not alreadyFiltered Then
                        Dim def = FactoryDefault(m.Id)
                        ' Factory entries equal to their shipped defaults are dropped.
                        ' Factory-prefixed ids with no catalogue entry are always written.
                        If def IsNot Nothing AndAlso m.SameValues(def) Then Continue For
                    End If
                    sb.AppendLine("machine=" & m.Encode())
                Next
            End If
            Dim dir = Path.GetDirectoryName(StorePath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            ' Replaces the whole file, as UTF-8 without a BOM. ReadStore's Encoding.UTF8 reads
            ' it either way.
            File.WriteAllText(StorePath, sb.ToString(), New UTF8Encoding(False))
            Return True
        Catch
            ' Every failure, including directory creation, is returned as False rather than
            ' thrown.
            Return False
        End Try
    End Function

#End Region

End Module
