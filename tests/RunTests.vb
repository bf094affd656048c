''' <summary>
''' Runs the upgrade tool's entry point on copies of a sample v5 data folder and checks three
''' things: its console output, the settings and plug-in state written to the new database, and
''' which files are moved into the backup folder. The success path expects a fixed set of settings
''' rows and a top level left with only the root hints file, the database and the backup. The
''' refusal cases check that each error is printed as an ERROR line and that the run still ends with
''' the pause prompt. They also compare sorted recursive listings taken before and after, so that a
''' refused run must leave the folder as it was.
''' </summary>
Public Class RunTests
    Private Shared Function Listing(dir As String) As String()
        ' Sorting makes two listings comparable, because the file system does not promise an
        ' order.
        Return IO.Directory.GetFileSystemEntries(dir, "*", IO.SearchOption.AllDirectories).OrderBy(Function(p) p).ToArray()
    End Function

    <Fact>
    Public Sub UpgradeFillsTheDatabaseAndMovesTheV5FilesToTheBackup()
        Dim output As String = Nothing
        Dim dir = UpgradedSample(output)
        Assert.Contains("SUCCESS! Upgrade complete.", output)
        Assert.EndsWith("--- Press any key to continue ---", output.TrimEnd())
        ' Serial and version rows are excluded, and the remaining ids must be exactly these five.
        Assert.Equal(New String() {"ipblock", "options", "plugins", "zonedefaults", "zonegroups"},
                     Query(dir, "SELECT id FROM settings WHERE id NOT IN ('masterserial','slaveserial','dbver') ORDER BY id").Select(Function(r) CStr(r(0))))
        ' GetHostPlugIn keeps its inner XML, PlugIn its text.
        Dim state = Query(dir, "SELECT id, state FROM pluginstate ORDER BY id").ToDictionary(Function(r) CStr(r(0)), Function(r) CStr(r(1)))
        Assert.Equal("<State hits=""42"">cached</State>", state("6f1d2c3b-4a59-4e7d-8c21-0b9a8e7f6d51"))
        Assert.Equal("region=EU;updated=2024-01-15", state("a2c4e6f8-1b3d-4f5a-9c7e-2d4f6a8b0c13"))
        ' Only these two plug-ins have saved state, so no empty rows are written for the others.
        Assert.Equal(2, state.Count)

        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "named.root")))
        Dim backup = IO.Path.Combine(dir, "v5-backup")
        For Each f In {"sdnsplus.config.xml", "editrecs.config.xml", "plugin_state.xml", "ip_blocking.config.xml",
                       "plugin_a2c4e6f8-1b3d-4f5a-9c7e-2d4f6a8b0c13.config", IO.Path.Combine("ZoneFiles", "_zones.sdzdb")}
            Assert.True(IO.File.Exists(IO.Path.Combine(backup, f)), f)
        Next
        Assert.Equal(New String() {"named.root", "sdnsplus.db", "v5-backup"},
                     IO.Directory.GetFileSystemEntries(dir).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(n) n))
        Assert.Contains("WARNING: Could not move file ""license.xml""", output)
    End Sub

    Private Shared Sub AssertError(lineEnd As String, output As String)
        ' Output is split on CRLF or LF. One line must begin with ERROR: and end with the given
        ' text, because the text between the two varies.
        Assert.Contains(output.Split({vbCrLf, vbLf}, StringSplitOptions.None), Function(l) l.StartsWith("ERROR: ") AndAlso l.EndsWith(lineEnd))
    End Sub

    <Fact>
    Public Sub RefusalsPrintAnErrorAndLeaveTheFolderAsItWas()
        Dim dir = CopySample()
        Dim before = Listing(dir)
        ' Two arguments are refused before any folder is examined.
        Assert.Contains("ERROR: Too many arguments.", RunMain(dir, dir))
        ' Without an argument the default folder is used; it does not exist on a test machine.
        Assert.Contains("ERROR: Application data folder (" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\", RunMain())
        Assert.Contains("ERROR: Application data folder (" & dir & "-missing) does not exist.", RunMain(dir & "-missing"))
        ' An empty database file is enough to cause the refusal, and it must be left empty with
        ' nothing else added.
        IO.File.WriteAllText(IO.Path.Combine(dir, "sdnsplus.db"), "")
        AssertError("v. 6+ database file (" & dir & "\sdnsplus.db) already exists.", RunMain(dir))
        Assert.Equal(before.Concat({IO.Path.Combine(dir, "sdnsplus.db")}).OrderBy(Function(p) p), Listing(dir))
        Assert.Equal("", IO.File.ReadAllText(IO.Path.Combine(dir, "sdnsplus.db")))
        IO.File.Delete(IO.Path.Combine(dir, "sdnsplus.db"))
        IO.File.Delete(IO.Path.Combine(dir, "sdnsplus.config.xml"))
        Dim output = RunMain(dir)
        AssertError("v. 5.x configuration file (" & dir & "\sdnsplus.config.xml) does not exist.", output)
        Assert.DoesNotContain("SUCCESS", output)
        Assert.EndsWith("--- Press any key to continue ---", output.TrimEnd())
        ' With the v5 config missing, nothing is changed apart from that file's own absence.
        Assert.Equal(before.Where(Function(p) IO.Path.GetFileName(p) <> "sdnsplus.config.xml"), Listing(dir))
    End Sub
End Class
