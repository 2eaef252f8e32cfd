Imports System.IO
Imports RalleLor
Imports Xunit

Public Class MachineDefTests

    <Fact>
    Public Sub EncodeThenDecodeGivesAnEqualMachine()
        ' Name and Details hold | and =, the separators of the v1|key=value line, plus %. This
        ' checks that Encode and Decode carry them through unchanged.
        Dim m As New MachineDef With {.Id = "user-1", .Name = "Bench|A=B", .Details = "50% = half | more",
                                      .RunsLaser = True, .RunsKnife = True, .WorkX = 12.5, .WorkY = 300,
                                      .MaxFeedXY = 3000, .AccelZ = 99.1234, .MaxShankMm = 6.35}
        Dim back = MachineDef.Decode(m.Encode())
        Assert.True(back.SameValues(m))
        Assert.Equal("Bench|A=B", back.Name)
        Assert.Equal("50% = half | more", back.Details)
        Assert.Equal(99.1234, back.AccelZ)

        ' Clone makes an independent copy, so renaming the copy leaves m alone. SameValues lets
        ' 12.5 and 12.50004 match but not a changed name, and it is False against Nothing.
        Dim copy = m.Clone()
        copy.WorkX = 12.50004
        Assert.True(copy.SameValues(m))
        copy.Name = "Other"
        Assert.False(copy.SameValues(m))
        Assert.Equal("Bench|A=B", m.Name)
        Assert.False(m.SameValues(Nothing))
    End Sub

    <Fact>
    Public Sub DecodeRefusesBadLinesAndReadsBadNumbersAsZero()
        ' A line must start with v1 and carry an id, or Decode gives Nothing. When the name is
        ' missing, the id is used as the name.
        Assert.Null(MachineDef.Decode("v2|id=a|name=A"))
        Assert.Null(MachineDef.Decode("v1"))
        Assert.Null(MachineDef.Decode("v1|name=A|wx=5"))
        Assert.Null(MachineDef.Decode(""))
        Assert.Equal("abc", MachineDef.Decode("v1|id=abc").Name)

        ' Bad numbers do not reject the line: text, negatives, NaN and Infinity all read as 0. A
        ' flag is true only for 1, and an empty key or a field without = is skipped.
        Dim m = MachineDef.Decode("v1|id=a|wx=abc|wy=-5|wz=NaN|fz=Infinity|axy=12.5|router=yes|laser=1|=x|junk")
        Assert.Equal(0.0, m.WorkX)
        Assert.Equal(0.0, m.WorkY)
        Assert.Equal(0.0, m.WorkZ)
        Assert.Equal(0.0, m.MaxFeedZ)
        Assert.Equal(12.5, m.AccelXY)
        Assert.False(m.RunsRouter)
        Assert.True(m.RunsLaser)
    End Sub

    <Fact>
    Public Sub CapabilitiesFollowTheJobSetupTexts()
        ' RunsJobType checks the known Job Setup texts against the flags. A text it does not know,
        ' such as Pen/Knife without spaces, or Nothing counts as runnable.
        Dim laser = MachineLibrary.FactoryDefault("selrodex-laser-650x500")
        Assert.True(laser.RunsJobType("Laser"))
        Assert.False(laser.RunsJobType("Router"))
        Assert.False(laser.RunsJobType("Plasma"))
        Assert.False(laser.RunsJobType("Pen / Knife"))
        Assert.True(laser.RunsJobType("Pen/Knife"))
        Assert.True(laser.RunsJobType(Nothing))
        Assert.Equal("Laser", laser.JobTypesText())

        Dim qb2 = MachineLibrary.FactoryDefault("selrodex-qb2v2-1000x1000")
        Assert.True(qb2.RunsJobType("Pen / Knife"))
        ' JobTypesText lists the set flags in a fixed order, joined by comma and space, and is
        ' empty when none is set.
        Assert.Equal("Router, Laser, Plasma, Pen / Knife", qb2.JobTypesText())
        Assert.Equal("", New MachineDef().JobTypesText())
    End Sub

    <Fact>
    Public Sub ToMotionLimitsKeepsDefaultsForUnknownLimits()
        ' Limits that the factory laser entry leaves unknown keep the MotionLimits defaults, and
        ' laser mode follows the machine.
        Dim laserLimits = MachineLibrary.FactoryDefault("selrodex-laser-650x500").ToMotionLimits()
        Dim defaults As New MotionLimits()
        Assert.Equal(defaults.MaxRateX, laserLimits.MaxRateX)
        Assert.Equal(defaults.MaxRateZ, laserLimits.MaxRateZ)
        Assert.Equal(defaults.AccelY, laserLimits.AccelY)
        Assert.Equal(defaults.AccelZ, laserLimits.AccelZ)
        Assert.True(laserLimits.LaserMode)

        Dim routerLimits = MachineLibrary.FactoryDefault("selrodex-metalstormv2-800x1200").ToMotionLimits()
        ' Known values of a router come through as they are.
        Assert.Equal(7000.0, routerLimits.MaxRateY)
        Assert.Equal(1500.0, routerLimits.MaxRateZ)
        Assert.Equal(250.0, routerLimits.AccelX)
        Assert.Equal(250.0, routerLimits.AccelZ)
        Assert.False(routerLimits.LaserMode)
        ' A router that also runs a laser is not put in laser mode.
        Assert.False(MachineLibrary.FactoryDefault("selrodex-ub36-500x750").ToMotionLimits().LaserMode)
    End Sub
End Class

''' <summary>
''' Runs the machine library against a temporary store file through StorePathOverride.
''' </summary>
Public Class MachineLibraryTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh directory. Since xUnit builds one instance per test, each
    ''' test starts with no store file.
    ''' </summary>
    Private ReadOnly _store As String = Path.Combine(Path.GetTempPath(), "machines-" & Guid.NewGuid().ToString("N"), "machines.cfg")

    Public Sub New()
        MachineLibrary.StorePathOverride = _store
    End Sub

    ''' <summary>
    ''' Clearing the override points the library back at its normal store. The whole directory is
    ''' deleted, along with anything the test wrote.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        MachineLibrary.StorePathOverride = ""
        Dim dir = Path.GetDirectoryName(_store)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    Private Function MachineLines() As String()
        ' Only machine= lines count, since the store also holds other keys such as last=.
        Return File.ReadAllLines(_store).Where(Function(l) l.StartsWith("machine=")).ToArray()
    End Function

    <Fact>
    Public Sub SaveAllWritesOnlyEditsAndUserMachines()
        ' With no store file, LoadAll gives the 12 catalogue machines.
        Dim all = MachineLibrary.LoadAll()
        Assert.Equal(12, all.Count)
        Assert.True(all(0).SameValues(MachineLibrary.FactoryMachines()(0)))

        all(1).Name = "My QB2"
        Dim mine As New MachineDef With {.Id = MachineLibrary.NewUserId(), .Name = "Shop router", .RunsRouter = True}
        all.Add(mine)
        Assert.True(MachineLibrary.SaveAll(all))
        ' Only the edited factory machine and the user machine are written, and unchanged factory
        ' entries are not stored.
        Assert.Equal(2, MachineLines().Length)

        Dim reloaded = MachineLibrary.LoadAll()
        Assert.Equal(13, reloaded.Count)
        ' The edit keeps its factory id and its place in the list, and user machines follow the 12
        ' factory ones.
        Assert.Equal("My QB2", reloaded(1).Name)
        Assert.Equal(MachineLibrary.FactoryMachines()(1).Id, reloaded(1).Id)
        Assert.True(reloaded(12).SameValues(mine))
        Assert.Same(reloaded(12), MachineLibrary.FindById(reloaded, mine.Id))

        ' Leaving the user machine and the edit out removes both.
        Assert.True(MachineLibrary.SaveAll(MachineLibrary.FactoryMachines()))
        ' Saving the bare catalogue clears every machine line, so the edited machine falls back to
        ' its catalogue name.
        Assert.Empty(MachineLines())
        Assert.Equal(12, MachineLibrary.LoadAll().Count)
        Assert.Equal(MachineLibrary.FactoryMachines()(1).Name, MachineLibrary.LoadAll()(1).Name)
    End Sub

    <Fact>
    Public Sub StoredFactoryMachineTheCatalogueNoLongerKnowsIsKept()
        Directory.CreateDirectory(Path.GetDirectoryName(_store))
        ' This hand-written store holds a factory-style id the catalogue lacks, plus one user id
        ' twice.
        File.WriteAllLines(_store, {"# header", "machine=v1|id=selrodex-retired|name=Retired",
                                    "machine=v1|id=user-x|name=First", "machine=v1|id=user-x|name=Second"})
        Dim all = MachineLibrary.LoadAll()
        ' The unknown factory id is not loaded, and of the duplicate user ids the first wins,
        ' giving 12 + 1.
        Assert.Equal(13, all.Count)
        Assert.Null(MachineLibrary.FindById(all, "selrodex-retired"))
        Assert.Equal("First", all(12).Name)

        ' Saving only the 12 catalogue machines drops the user machine but keeps the unknown
        ' factory line, written out with every field.
        Assert.True(MachineLibrary.SaveAll(all.Take(12)))
        Assert.Equal({"machine=v1|id=selrodex-retired|name=Retired|details=|router=0|laser=0|plasma=0|knife=0|wx=0|wy=0|wz=0|fxy=0|fz=0|axy=0|az=0|shank=0"},
                     MachineLines())
    End Sub

    <Fact>
    Public Sub CatalogueLookups()
        Assert.Equal("QB2 V2 1000x1000", MachineLibrary.FactoryDefault("selrodex-qb2v2-1000x1000").Name)
        ' Catalogue ids are matched case-sensitively.
        Assert.Null(MachineLibrary.FactoryDefault("SELRODEX-qb2v2-1000x1000"))
        Dim id = MachineLibrary.NewUserId()
        ' User ids are user- plus 32 lower-case hex digits, different on each call, and never
        ' count as factory.
        Assert.Matches("^user-[0-9a-f]{32}$", id)
        Assert.NotEqual(id, MachineLibrary.NewUserId())
        Assert.False(New MachineDef With {.Id = id}.IsFactory)
        ' An empty id or a Nothing list finds nothing.
        Assert.Null(MachineLibrary.FindById(MachineLibrary.FactoryMachines(), ""))
        Assert.Null(MachineLibrary.FindById(Nothing, id))
    End Sub

    <Fact>
    Public Sub LastMachineIdIsRememberedAndMachinesKept()
        ' There is no store yet, so there is no last id.
        Assert.Equal("", MachineLibrary.GetLastMachineId())
        Dim mine As New MachineDef With {.Id = "user-1", .Name = "Mine"}
        MachineLibrary.SaveAll({mine})
        MachineLibrary.SetDefaultJobType("user-1", "Router")

        MachineLibrary.SetLastMachineId("user-1")
        Assert.Equal("user-1", MachineLibrary.GetLastMachineId())
        ' The user machine follows the 12 factory ones at index 12.
        Assert.Equal("Mine", MachineLibrary.LoadAll()(12).Name)
        Assert.Equal("Router", MachineLibrary.GetDefaultJobType("user-1"))

        ' Saving the list keeps the last id and the job types.
        MachineLibrary.SaveAll({mine})
        Assert.Equal("user-1", MachineLibrary.GetLastMachineId())
        Assert.Equal("Router", MachineLibrary.GetDefaultJobType("user-1"))
    End Sub

    <Fact>
    Public Sub AStoreThatCannotBeReadIsNotOverwritten()
        Directory.CreateDirectory(Path.GetDirectoryName(_store))
        File.WriteAllLines(_store, {"last=user-x", "machine=v1|id=user-x|name=Mine"})
        ' Another holder lets others write but not read.
        Using New FileStream(_store, FileMode.Open, FileAccess.Read, FileShare.Write)
            ' The open stream lets others only write, so reading fails. LoadAll falls back to the
            ' catalogue, SaveAll reports False, and both setters write nothing rather than replace
            ' a store they could not read.
            Assert.Equal(12, MachineLibrary.LoadAll().Count)
            Assert.False(MachineLibrary.SaveAll(MachineLibrary.LoadAll()))
            MachineLibrary.SetLastMachineId("user-y")
            MachineLibrary.SetDefaultJobType("user-x", "Laser")
        End Using
        ' The file still holds exactly its two original lines.
        Assert.Equal({"last=user-x", "machine=v1|id=user-x|name=Mine"}, File.ReadAllLines(_store))
    End Sub

    <Fact>
    Public Sub DefaultJobTypeIsSetReadAndForgotten()
        Assert.Equal("", MachineLibrary.GetDefaultJobType("selrodex-qb2v2-1000x1000"))
        MachineLibrary.SetDefaultJobType("selrodex-qb2v2-1000x1000", " Pen / Knife ")
        ' The job type is stored trimmed, and an empty machine id gives an empty result.
        Assert.Equal("Pen / Knife", MachineLibrary.GetDefaultJobType("selrodex-qb2v2-1000x1000"))
        Assert.Equal("", MachineLibrary.GetDefaultJobType(""))

        ' An unchanged value leaves the file as it is.
        File.AppendAllText(_store, "# marker" & Environment.NewLine)
        MachineLibrary.SetDefaultJobType("selrodex-qb2v2-1000x1000", "Pen / Knife")
        ' The marker survives because an unchanged value does not rewrite the file.
        Assert.Contains("# marker", File.ReadAllText(_store))

        MachineLibrary.SetDefaultJobType("selrodex-qb2v2-1000x1000", "   ")
        Assert.Equal("", MachineLibrary.GetDefaultJobType("selrodex-qb2v2-1000x1000"))
        ' Whitespace clears the entry. The rewrite drops the marker, so lines the library does not
        ' write itself are lost when it saves.
        Assert.DoesNotContain("# marker", File.ReadAllText(_store))
        MachineLibrary.SetDefaultJobType("selrodex-qb2v2-1000x1000", "Laser")
        ' An empty string clears the entry too.
        MachineLibrary.SetDefaultJobType("selrodex-qb2v2-1000x1000", "")
        Assert.Equal("", MachineLibrary.GetDefaultJobType("selrodex-qb2v2-1000x1000"))
    End Sub
End Class
