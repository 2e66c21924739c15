''' <summary>
''' Starts the program through RunningProgram under different PDFArgs, config files and blocked
''' output paths, then checks what it writes, logs and prints and whether it keeps running or exits.
''' The last two tests call Config and OnlineArgs directly inside the test process. Cipher builds
''' the caller argument that OnlineArgs.Parse reads by encoding text as UTF-8 Base64.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartsHiddenReportsToTheParentAndExitsWithIt()
        Using app As New RunningProgram(configIni:="[Main]" & vbLf & "AppType=retail" & vbLf)
            app.Started()
            ' AppType=retail from config.ini must reach the url file as apptype=retail.
            Assert.Contains("Licence:status00;", RunningProgram.ReadWritten(Path.Combine(app.DataFolder, "cache")))
            Assert.Contains("apptype=retail", RunningProgram.ReadWritten(Path.Combine(app.DataFolder, "url")))
            Assert.Contains("dormemex:status00:", app.Output())
            Assert.False(app.Program.HasExited)
            ' Killing the sleep process that serves as parent must make the program exit within 15
            ' seconds.
            app.Parent.Kill()
            Assert.True(app.Program.WaitForExit(15000), "still running after the parent ended")
        End Using
    End Sub

    <Fact>
    Public Sub StartsAndTakesMessagesWhenUrlAndCacheCannotBeWritten()
        Using app As New RunningProgram()
            ' Folders with the url and cache names make writing those files fail; they are made
            ' before Started so the program meets them at start-up, yet status must still go out
            ' and messages still be handled.
            Directory.CreateDirectory(Path.Combine(app.DataFolder, "url"))
            Directory.CreateDirectory(Path.Combine(app.DataFolder, "cache"))
            app.Started()
            Assert.True(RunningProgram.WaitFor(Function() app.Output().Contains("dormemex:status00:")), "stopped at url")
            app.Send("action06{""id"":""6""}")
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("purchase window shown")), "stopped at cache")
        End Using
    End Sub

    <Fact>
    Public Sub ExitsWithoutPDFArgs()
        ' A factory returning Nothing makes RunningProgram start the program with no PDFArgs
        ' argument.
        Using app As New RunningProgram(Function(pid) Nothing)
            Assert.True(app.Program.WaitForExit(15000))
            Assert.Contains("Invalid handle or pid, exit", app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ExitsWhenTheParentIsNotRunning()
        ' A process that has already exited supplies a pid with no running process behind it.
        Dim gone = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
        gone.WaitForExit()
        Using app As New RunningProgram(Function(pid) "plang=10&pptr=1&pid=" & gone.Id)
            Assert.True(app.Program.WaitForExit(15000))
            Assert.Contains($"Kill invalid process: {gone.Id}", app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub OnlineLaunchFromAnotherParentKillsTheParentAndExits()
        ' The caller value is Base64 text naming the real parent's pid; the program must log the
        ' parsed values, kill that parent and exit.
        Using app As New RunningProgram(Function(pid) $"plang=10&pptr=1&pid={pid}&caller=arg=" & Cipher($"parent={pid}&lang=fr&channel=abc"))
            Assert.True(app.Program.WaitForExit(15000))
            Assert.True(app.Parent.WaitForExit(5000), "the parent was not killed")
            Assert.Contains("OnlineArgs: ProcessID: " & app.Parent.Id & ", Lang: fr, Channel: abc", app.Log())
            Assert.Contains("Invalid online args, exit", app.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ParentLangMapsCodesToShortCodes()
        ' The setter takes a language code and the getter returns the short code; the unknown code
        ' "999" falls back to "en".
        Config.ParentLang = CommProduct.LangCode.French
        Assert.Equal("fr", Config.ParentLang)
        Assert.Equal("French", Config.AppLanguage)
        Config.ParentLang = "999"
        Assert.Equal("en", Config.ParentLang)
    End Sub

    <Fact>
    Public Sub OnlineArgsParseReadsTheCipherAndFallsBack()
        Dim full = OnlineArgs.Parse(Cipher("parent=12&lang=de&channel=abc"))
        Assert.Equal("ProcessID: 12, Lang: de, Channel: abc", full.ToString())
        ' Missing keys take the defaults pid 0, en and online, while text that is not valid Base64
        ' parses to Nothing.
        Dim empty = OnlineArgs.Parse(Cipher("other=1"))
        Assert.Equal("ProcessID: 0, Lang: en, Channel: online", empty.ToString())
        Assert.Null(OnlineArgs.Parse("not the cipher"))
    End Sub

    ''' <summary>The launcher's argument cipher as the stand-in reads it.</summary>
    Private Shared Function Cipher(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function
End Class
