' Runs the built LedExport.exe as its caller does, answering its message boxes.
Public Class ProgramTests
    ''' <summary>
    ''' The entry is 76 characters: a leading company digit, the date 15032026 that names the
    ''' 03-2026.led file, two amounts, the number 1001 and a 30-character name.
    ''' </summary>
    Const Entry As String = "11000115032026      125.50     10.00      1001ACME SUPPLIES                 "
    ReadOnly Dir As String = TempDir()

    Shared Function TempDir() As String
        ' xUnit builds a new instance for each test, so every test gets its own random folder.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' One Util.fil record: 20 bytes of other fields, then each company's name and data folder dir/coN.
    Shared Sub WriteUtil(dir As String)
        ' Twenty spaces plus five 125-character company entries make 645 characters before padding
        ' to utln.
        Dim rec = New String(" "c, 20)
        For c = 1 To 5
            rec &= ("Company " & c).PadRight(25) & Path.Combine(dir, "co" & c).PadRight(100)
        Next
        File.WriteAllText(Path.Combine(dir, "Util.fil"), rec.PadRight(utln))
    End Sub

    Function DataFolder(company As Integer) As String
        Dim folder = Directory.CreateDirectory(Path.Combine(Dir, "co" & company)).FullName
        File.WriteAllText(Path.Combine(folder, "catnames.fil"), "")
        Return folder
    End Function

    Shared Function Xdo(args As String) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return p.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    ' Starts the program in Dir with the line as one argument, copies each message box's text as it
    ' shows (the clipboard is emptied between boxes), answers it with its keys, and returns the texts.
    Function Run(line As String, ParamArray keys As String()) As List(Of String)
        ' The line goes in quotes as one argument, so the spaces inside its fixed-width fields
        ' don't split it.
        Dim start As New ProcessStartInfo("mono", """" & GetType(Module1).Assembly.Location & """ """ & line & """") With {.WorkingDirectory = Dir, .UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve the program's backslash and differently cased paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim texts As New List(Of String)
        Using p = Process.Start(start)
            For Each key In keys
                Dim text = ""
                ' This polls every 200 ms for about 20 seconds; a box that never shows leaves an
                ' empty text in the list.
                For i = 1 To 100
                    Thread.Sleep(200)
                    Xdo("key ctrl+c")
                    text = Clipboard.GetText()
                    If text <> "" Then Exit For
                Next
                texts.Add(text)
                ' Emptying the clipboard keeps the next poll from reading this box's text again.
                Clipboard.Clear()
                Xdo("key " & key)
            Next
            ' With no keys given, the run must end within 20 seconds without showing any box.
            Assert.True(p.WaitForExit(20000))
        End Using
        Return texts
    End Function

    <Fact>
    Sub PostsEntry()
        WriteUtil(Dir)
        Dim folder = DataFolder(1)
        Run(Entry)
        ' Company digit 0 with 00 in place of characters 4 and 5 still posts a second record,
        ' numbered 2 at offset 256, holding "1 " where the first holds "01".
        Run("0" & Entry.Substring(1, 3) & "00" & Entry.Substring(6))
        Dim led = File.ReadAllText(Path.Combine(folder, "03-2026.led"))
        ' The file holds two 256-character records.
        Assert.Equal(512, led.Length)
        Assert.Equal("1    100032026" & "15" & "ACME SUPPLIES".PadRight(30), led.Substring(0, 46))
        Assert.Equal("      1001" & "01" & "0" & "      125.50", led.Substring(88, 25))
        Assert.Equal("     10.00" & "202603", led.Substring(153, 16))
        Assert.Equal("2    100032026", led.Substring(256, 14))
        Assert.Equal("1 ", led.Substring(256 + 98, 2))
    End Sub

    <Fact>
    Sub RefusesShortLine()
        WriteUtil(Dir)
        Dim folder = DataFolder(1)
        Assert.Contains("to short 76 75", Run(Entry.Substring(0, 75), "Return")(0))
        Assert.False(File.Exists(Path.Combine(folder, "03-2026.led")))
    End Sub

    <Fact>
    Sub PicksDataFolder()
        WriteUtil(Dir)
        Dim folder = DataFolder(3)
        Run("3" & Entry.Substring(1))
        Assert.True(File.Exists(Path.Combine(folder, "03-2026.led")))
        ' Tab Return answers the not-found box with its other button, and no file is written.
        Assert.Contains("Files were not found", Run("2" & Entry.Substring(1), "Tab Return")(0))
        Assert.False(File.Exists(Path.Combine(Dir, "03-2026.led")))
        ' Plain Return leads to a second box and writes one 256-byte record in the working folder
        ' Dir.
        Assert.Contains("PLEASE Check Company Setups", Run("2" & Entry.Substring(1), "Return", "Return")(1))
        Assert.Equal(256, New FileInfo(Path.Combine(Dir, "03-2026.led")).Length)
    End Sub

    <Fact>
    Sub ReportsFileThatCannotBeOpened()
        ' Folders in place of both files make each open fail; the Util.fil message comes first and
        ' the 03-2026.led one third.
        Directory.CreateDirectory(Path.Combine(Dir, "03-2026.led"))
        Directory.CreateDirectory(Path.Combine(Dir, "Util.fil"))
        Dim texts = Run("6" & Entry.Substring(1), "Return", "Return", "Return")
        Assert.Contains("Util.fil Record could not be loaded", texts(0))
        Assert.Contains("03-2026.led Record could not be loaded", texts(2))
    End Sub
End Class
