''' <summary>action05 through a running program, and the PdfToXXX dialog shown with its real properties.</summary>
Public Class ConversionTests

    ''' <summary>
    ''' Writes a file holding only a PDF header line and returns its full path, so the program gets
    ''' a source with a .pdf name and a PDF signature.
    ''' </summary>
    Private Shared Function Pdf(folder As String, name As String) As String
        Dim file = Path.Combine(folder, name)
        IO.File.WriteAllText(file, "%PDF-1.4" & vbLf)
        Return file
    End Function

    ''' <summary>
    ''' Builds an action05 line with a fresh Guid as "id", the action in "f" and the source path in
    ''' "s"; the doubled braces produce literal braces, and more is spliced in before the closing
    ''' one, so it must start with a comma, e.g. ",""d"":""/tmp/out""" gives
    ''' ..."s":"...","d":"/tmp/out"}.
    ''' </summary>
    Private Shared Function Action05(action As String, source As String, Optional more As String = "") As String
        Return $"action05{{""id"":""{Guid.NewGuid()}"",""f"":""{action}"",""s"":""{source}""{more}}}"
    End Function

    <Fact>
    Public Sub PdfToWordWritesIntoTheOutputFolderAndRemindsOfTheTrial()
        Using app = New RunningProgram().Started()
            ' Waiting for the start-up reminder first fixes the baseline at one, so the final
            ' count of two shows the conversion added exactly one more.
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("trial reminder window shown")))
            Dim source = Pdf(app.Home, "report.pdf")
            Dim output = Path.Combine(app.Home, "out")
            ' The "d" field names the output folder; the result is expected there under the
            ' source's base name with the .docx extension.
            app.Send(Action05("pdf-to-word", source, $",""d"":""{output}"""))
            Assert.Contains($"source: {source}", RunningProgram.ReadWritten(Path.Combine(output, "report.docx")))
            Assert.Equal(2, MessageTests.Count(app.Log(), "trial reminder window shown"))
        End Using
    End Sub

    <Fact>
    Public Sub FromPdfWithoutOutputFolderWritesToTheTempFolderInTheParentsLanguage()
        ' The parent's language goes in as plang and no "d" field is sent, so the text output
        ' falls back to TempOutputFolder and must report the short code fr.
        Using app = New RunningProgram(Function(pid) $"plang={CommProduct.LangCode.French}&pptr=1&pid={pid}").Started()
            app.Send(Action05("pdf-to-text", Pdf(app.Home, "notes.pdf")))
            Assert.Contains("appLangCode: fr", RunningProgram.ReadWritten(Path.Combine(app.TempOutputFolder, "notes.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub WordToPdfSendsTheTimestampedFile()
        Using app = New RunningProgram().Started()
            Dim source = Path.Combine(app.Home, "letter.doc")
            File.WriteAllText(source, "letter")
            app.Send(Action05("word-to-pdf", source))
            ' word-to-pdf is not found by folder but announced on standard output; the test waits
            ' for the prefixed line, then strips the prefix to get the written path.
            Assert.True(RunningProgram.WaitFor(Function() app.Output().Any(Function(line) line.StartsWith("dormemex:topdf:"))))
            Dim output = app.Output().Single(Function(line) line.StartsWith("dormemex:topdf:")).Substring("dormemex:topdf:".Length)
            Assert.Equal(app.TempOutputFolder, Path.GetDirectoryName(output))
            ' The name is digits plus .pdf, not the source's name, so the file is located only
            ' through the output line.
            Assert.Matches("^\d+\.pdf$", Path.GetFileName(output))
            Assert.Contains($"source: {source}", File.ReadAllText(output))
        End Using
    End Sub

    <Fact>
    Public Sub Ocr2SendsItsFileAndPassesLanguagesAndRanges()
        Using app = New RunningProgram().Started()
            ' "l" carries the OCR languages and "m" the page ranges; the written file must echo
            ' both as a JSON object.
            app.Send(Action05("ocr2", Pdf(app.Home, "scan.pdf"), ",""l"":""en,fr"",""m"":""1-2"""))
            Assert.True(RunningProgram.WaitFor(Function() app.Output().Any(Function(line) line.StartsWith("dormemex:ocr:"))))
            Dim output = app.Output().Single(Function(line) line.StartsWith("dormemex:ocr:")).Substring("dormemex:ocr:".Length)
            Assert.Contains("{""language"":""en,fr"",""ranges"":""1-2""}", File.ReadAllText(output))
        End Using
    End Sub

    <Fact>
    Public Sub MissingSourceOpensNothing()
        Using app = New RunningProgram().Started()
            ' The action06 line follows the failing action05 in the same write, so its purchase
            ' window proves the message loop went on, while no "pdf-to-word ::" entry shows no
            ' conversion began.
            app.Send(Action05("pdf-to-word", Path.Combine(app.Home, "missing.pdf")), "action06{""id"":""6""}")
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("purchase window shown")))
            Assert.DoesNotContain("pdf-to-word ::", app.Log())
        End Using
    End Sub

    ''' <summary>
    ''' An unknown action name, and an "l" value whose backslash is not a valid JSON escape, must
    ''' each reach the log as an [ERROR] line naming the exception type.
    ''' </summary>
    <Theory>
    <InlineData("pdf-to-foo", "%PDF-1.4", "", "System.NotSupportedException: Unknown action")>
    <InlineData("ocr2", "%PDF-1.4", ",""l"":""en\de""", "Newtonsoft.Json.JsonReaderException")>
    Public Sub FailedConversionShowsTheError(action As String, content As String, more As String, failure As String)
        Using app = New RunningProgram().Started()
            Dim source = Path.Combine(app.Home, "in.pdf")
            File.WriteAllText(source, content)
            app.Send(Action05(action, source, more))
            Assert.True(RunningProgram.WaitFor(Function() app.Log().Contains("[ERROR] " & failure)))
        End Using
    End Sub

    <Theory>
    <InlineData("pdf-to-word", "PDF >> WORD")>
    <InlineData("word-to-pdf", "WORD >> PDF")>
    <InlineData("ocr2", "PDF >> OCR")>
    Public Sub DialogNamesTheActionAndCancelSendsNoResult(action As String, caption As String)
        ' The dialog runs inside the test process, with its own temporary folder that the Finally
        ' block deletes.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim output As New StringWriter()
        Dim standardOutput = Console.Out
        ' Console output is captured so any result line the dialog prints can be checked; the
        ' original writer is restored in Finally.
        Console.SetOut(output)
        ' These shared values are set before the dialog is built and are not reset afterwards.
        Config.ParentWindowHandle = 1
        CloudPDFConvert.GetClientInfo = Function(specialID) New CloudPDFConvert.ClientInfo()
        Try
            ' pdf-to-word gets a folder as its destination; the other actions get a file path.
            Dim dialog As New PdfToXXX With {.Action = action, .Src = Pdf(folder, "a.pdf"), .Dst = If(action = "pdf-to-word", folder, Path.Combine(folder, "b.pdf"))}
            dialog.Show()
            Assert.Equal(caption, dialog.Controls("lblCaption").Text)
            Dim progress = dialog.Controls.Find("lblProgress", True).Single()
            ' Each poll pumps messages with Application.DoEvents so the progress label can update
            ' on the UI thread; a value other than "0%" shows work has begun before cancelling.
            Assert.True(RunningProgram.WaitFor(Function()
                                                   Application.DoEvents()
                                                   Return progress.Text <> "0%"
                                               End Function))
            ' Clicking btnOK while the worker runs must close and dispose the dialog.
            CType(dialog.Controls("btnOK"), Button).PerformClick()
            Assert.True(dialog.IsDisposed)
            ' The worker is waited out and one more DoEvents lets any completion handler run
            ' before checking that no Result was set and nothing prefixed was printed.
            Assert.True(RunningProgram.WaitFor(Function()
                                                   Application.DoEvents()
                                                   Return Not dialog.Worker.IsBusy
                                               End Function))
            Application.DoEvents()
            Assert.Null(dialog.Result)
            Assert.DoesNotContain("dormemex:", output.ToString())
        Finally
            Console.SetOut(standardOutput)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
