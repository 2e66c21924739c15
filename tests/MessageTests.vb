''' <summary>Messages from the parent, written to the client file of a running program.</summary>
Public Class MessageTests

    ''' <summary>
    ''' Counts only status lines whose payload after the prefix is empty.
    ''' </summary>
    Private Shared Function StatusCount(app As RunningProgram) As Integer
        Return app.Output().Count(Function(line) line = "dormemex:status00:")
    End Function

    <Fact>
    Public Sub Action01AsksForTheAccountWindowAndSendsTheStatusAgain()
        Using app = New RunningProgram().Started()
            ' Waiting for the reminder lets start-up finish its own writes before the cache is
            ' deleted.
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("trial reminder window shown")))
            Dim cache = Path.Combine(app.DataFolder, "cache")
            File.Delete(cache)
            ' The cache must reappear and a new status line must follow, so the count is taken
            ' before sending.
            Dim before = StatusCount(app)
            app.Send("action01{""id"":""1""}")
            Assert.True(RunningProgram.WaitFor(Function() File.Exists(cache) AndAlso StatusCount(app) > before))
            Assert.Contains("Passport: account window shown", app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub Action01ShowsTheTrialReminderForPackageType2()
        ' PackageType=2 in config.ini makes action01 show the trial reminder again instead of the
        ' account window.
        Using app = New RunningProgram(configIni:="[Main]" & vbLf & "PackageType=2" & vbLf).Started()
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("trial reminder window shown")))
            app.Send("action01{""id"":""1""}")
            Assert.True(RunningProgram.WaitFor(Function() Count(app.Log(), "trial reminder window shown") = 2))
            Assert.DoesNotContain("account window", app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub Action03SubmitsTheLogFiles()
        Using app = New RunningProgram().Started()
            app.Send("action03{""id"":""3""}")
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("Feedback submitted")))
            ' Single requires exactly one subfolder under Feedback, and it must hold a copy of the
            ' log file by name.
            Assert.Contains("CommUtilities.log", Directory.GetFiles(Directory.GetDirectories(Path.Combine(app.DataFolder, "Feedback")).Single()).Select(AddressOf Path.GetFileName))
        End Using
    End Sub

    <Fact>
    Public Sub Action04ChecksForUpdatesOfTheParent()
        Using app = New RunningProgram().Started()
            app.Send("action04{""id"":""4""}")
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("Updater.Check: no update server; would stop ")))
            ' The logged path must be sleep.exe under the test's base folder.
            Assert.Contains(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sleep.exe"), app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub Action06OnceForARepeatedIdAndBadLinesChangeNothing()
        Using app = New RunningProgram().Started()
            ' Two action06 lines share id 6, then come action07 with no JSON, the unknown action99
            ' and free text, then action06 with id 7; only ids 6 and 7 may open the purchase
            ' window.
            app.Send("action06{""id"":""6""}", "action06{""id"":""6""}", "action07", "action99{""id"":""9""}", "no message", "action06{""id"":""7""}")
            Assert.True(RunningProgram.WaitFor(Function() Count(app.Log(), "purchase window shown") >= 2))
            ' The extra second gives a late duplicate time to appear before the exact count, and
            ' the program must still be running after the bad lines.
            Thread.Sleep(1000)
            Assert.Equal(2, Count(app.Log(), "purchase window shown"))
            Assert.False(app.Program.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub Action07SumsNumbersAndJoinsOtherValuesInTheUpload()
        Using app = New RunningProgram().Started()
            ' Both lines carry the same fields: numeric "open" values are summed, 2 + 2 = 4, and
            ' string "tool" values are joined, "ocr" & "ocr" = "ocrocr".
            app.Send("action07{""id"":""7"",""open"":""2"",""tool"":""ocr""}", "action07{""id"":""8"",""open"":""2"",""tool"":""ocr""}")
            Assert.Contains("""behavior"":{""open"":4,""tool"":""ocrocr""}}", RunningProgram.ReadWritten(Path.Combine(app.DataFolder, "report.jsonl")))
        End Using
    End Sub

    ''' <summary>
    ''' Removing every copy shortens text by count × part length, e.g. "abab" and "ab": (4 − 0) \ 2
    ''' = 2 non-overlapping matches; an empty part divides by zero.
    ''' </summary>
    Friend Shared Function Count(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function
End Class
