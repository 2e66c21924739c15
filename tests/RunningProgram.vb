''' <summary>
''' The built program started under Mono as the parent starts it: a live throwaway parent, fresh HOME
''' and TMPDIR folders, and what it sends on standard output collected line by line.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "syrovia-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Parent As Process = Process.Start(New ProcessStartInfo("sleep", "600") With {.UseShellExecute = False})
    Public ReadOnly Program As Process
    Private ReadOnly m_output As New List(Of String)

    ''' <param name="args">The PDFArgs value for the parent's pid (plang 10 when not given); Nothing starts with no PDFArgs.</param>
    Public Sub New(Optional args As Func(Of Integer, String) = Nothing, Optional configIni As String = Nothing)
        Dim pdfArgs = If(args, Function(pid) $"plang=10&pptr=1&pid={pid}")(Parent.Id)
        Directory.CreateDirectory(DataFolder)
        If configIni IsNot Nothing Then File.WriteAllText(Path.Combine(DataFolder, "config.ini"), configIni)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyroVia.exe")
        Dim info As New ProcessStartInfo("mono", If(pdfArgs Is Nothing, $"""{exe}""", $"""{exe}"" ""PDFArgs={pdfArgs}""")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("TMPDIR") = Home
        Program = Process.Start(info)
        AddHandler Program.OutputDataReceived, Sub(sender, e)
                                                   SyncLock m_output
                                                       If e.Data IsNot Nothing Then m_output.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Program.BeginOutputReadLine()
    End Sub

    Public ReadOnly Property DataFolder As String
        Get
            Return Path.Combine(Home, ".config", "SyroVia")
        End Get
    End Property

    Public ReadOnly Property TempOutputFolder As String
        Get
            Return Path.Combine(Home, "DormemexPDF_")
        End Get
    End Property

    Public Function Output() As String()
        SyncLock m_output
            Return m_output.ToArray()
        End SyncLock
    End Function

    Public Function Log() As String
        Dim file = Path.Combine(DataFolder, "Logs", "CommUtilities.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>Waits until the program has shown its window and reads the client file.</summary>
    Public Function Started() As RunningProgram
        Assert.True(WaitFor(Function() Output().Any(Function(line) line.StartsWith("dormemex:handle:"))), "no handle message")
        Return Me
    End Function

    ''' <summary>Appends lines to the client file, as the parent does.</summary>
    Public Sub Send(ParamArray lines As String())
        File.AppendAllText(Path.Combine(DataFolder, "client"), String.Join(vbLf, lines) & vbLf)
    End Sub

    ''' <summary>The text of a file once it has been written.</summary>
    Public Shared Function ReadWritten(file As String) As String
        Assert.True(WaitFor(Function() IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0), $"{file} not written")
        Return IO.File.ReadAllText(file)
    End Function

    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(100)
        End While
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        If Not Parent.HasExited Then Parent.Kill()
        Program.WaitForExit()
        Directory.Delete(Home, True)
    End Sub
End Class
