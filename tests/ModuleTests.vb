' Module1's file routines, in-process; none of these paths reaches a message box.
Public Class ModuleTests
    ReadOnly Dir As String = ProgramTests.TempDir()

    <Fact>
    Sub LoadOneCountsWritesAndReadsRecords()
        Dim endi As Integer
        ' loadone below gets bare file names that are found under NetPath, so the folder is given
        ' with a trailing separator.
        NetPath = Dir & Path.DirectorySeparatorChar
        ' The 2560 zero bytes count as ten records, and the 3072 bytes checked for twelve records
        ' at the end bear out 256 bytes each.
        File.WriteAllBytes(Path.Combine(Dir, "a.led"), New Byte(2559) {})
        loadone("a.led", endi, 0, 0, ledln)
        Assert.Equal(10, endi)
        ' A file that does not exist counts as zero records.
        loadone("new.led", endi, 0, 0, ledln)
        Assert.Equal(0, endi)
        ledrec0.nam0 = "ACME"
        loadone("a.led", endi, 11, 2, ledln)
        ' A second export that counted before that write also asks for record 11; it goes in as 12.
        ledrec0.nam0 = "BETA"
        loadone("a.led", endi, 11, 2, ledln)
        ' Record 11 still holds ACME, so the second write did not overwrite it.
        loadone("a.led", endi, 11, 1, ledln)
        Assert.Equal("ACME", Trim(ledrec0.nam0))
        loadone("a.led", endi, 12, 1, ledln)
        Assert.Equal("12", Trim(ledrec0.recnum0))
        Assert.Equal(3072, New FileInfo(Path.Combine(Dir, "a.led")).Length)
    End Sub

    <Fact>
    Sub LoadNoPathReadsSettingsRecord()
        ProgramTests.WriteUtil(Dir)
        loadNoPath(Path.Combine(Dir, "Util.fil"), 0, 1, 2, utln)
        Assert.Equal("Company 3", Trim(Utilfile0.Bname30))
        Assert.Equal(Path.Combine(Dir, "co3"), Trim(Utilfile0.Bpath30))
    End Sub

    <Fact>
    Sub LoadNetPathTakesFolderHoldingCatnames()
        File.WriteAllText(Path.Combine(Dir, "catnames.fil"), "")
        LoadNetPath(Dir)
        ' A backslash is appended here, not the platform separator.
        Assert.Equal(Dir & "\", NetPath)
    End Sub
End Class
