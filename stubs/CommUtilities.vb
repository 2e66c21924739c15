' Stand-in for the vendor's common utilities library (Zenvitor.CommUtilities): data and log folders,
' the log, small helpers, the parent-window messages and drawing helpers the program calls.

Namespace Zenvitor.CommUtilities

    Public Class Config
        ''' <summary>ApplicationData/product name, created on read.</summary>
        Public Shared ReadOnly Property UserAppDataPath As String
            Get
                Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.ProductName)).FullName
            End Get
        End Property

        Public Shared ReadOnly Property UserAppLogDir As String
            Get
                Return Directory.CreateDirectory(Path.Combine(UserAppDataPath, "Logs")).FullName
            End Get
        End Property
    End Class

    Public Class Logger
        Public Shared ReadOnly Property Log As New Logger()

        Public Sub i(message As Object)
            Write("INFO", message)
        End Sub

        Public Sub w(message As Object)
            Write("WARN", message)
        End Sub

        Public Sub e(message As Object)
            Write("ERROR", message)
        End Sub

        Private Sub Write(level As String, message As Object)
            SyncLock Me
                File.AppendAllText(Path.Combine(Config.UserAppLogDir, "CommUtilities.log"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{level}] {message}{Environment.NewLine}")
            End SyncLock
        End Sub
    End Class

    Public NotInheritable Class Utils
        Public NotInheritable Class INI
            Public Shared Function GetINI(section As String, key As String, defaultValue As String, file As String) As String
                If Not IO.File.Exists(file) Then Return defaultValue
                Dim current As String = Nothing
                For Each line In IO.File.ReadAllLines(file).Select(Function(l) l.Trim())
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        current = line.Substring(1, line.Length - 2).Trim()
                    ElseIf String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") Then
                        Dim pair = line.Split({"="c}, 2)
                        If String.Equals(pair(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return pair(1).Trim()
                    End If
                Next
                Return defaultValue
            End Function
        End Class

        ''' <summary>Splits on "&amp;", each pair on its first "=".</summary>
        Public Shared Function ParseQueryStringToDictionary(query As String) As Dictionary(Of Object, Object)
            Dim result As New Dictionary(Of Object, Object)
            For Each item In query.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim pair = item.Split({"="c}, 2)
                result(pair(0)) = If(pair.Length > 1, pair(1), "")
            Next
            Return result
        End Function

        Public Shared Function GetValueFromDictionary(dict As IDictionary(Of Object, Object), key As Object, defaultValue As Object) As Object
            Dim value As Object = Nothing
            Return If(dict IsNot Nothing AndAlso dict.TryGetValue(key, value), value, defaultValue)
        End Function

        ''' <summary>The launcher's argument cipher: Base64 of UTF-8 text; other input comes back unchanged.</summary>
        Public Shared Function DecryptString(text As String) As String
            Try
                Return New UTF8Encoding(False, True).GetString(Convert.FromBase64String(text))
            Catch ex As Exception
                Return text
            End Try
        End Function

        Public Shared Sub KillProcess(pid As Integer)
            Try
                Process.GetProcessById(pid).Kill()
            Catch ex As Exception
                Logger.Log.w(ex.Message)
            End Try
        End Sub

        Public Shared Function RegexGet(text As String, pattern As String, ignoreCase As Boolean) As String
            Dim match = Regex.Match(text, pattern, If(ignoreCase, RegexOptions.IgnoreCase, RegexOptions.None))
            Return If(match.Success, match.Value, "")
        End Function

        ''' <summary>Lower-case hex; a length of 16 takes the middle of the 32 digits.</summary>
        Public Shared Function MD5(text As String, length As Integer) As String
            Using hasher = Security.Cryptography.MD5.Create()
                Dim hex = String.Concat(hasher.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
                Return hex.Substring((32 - length) \ 2, length)
            End Using
        End Function

        Public Shared Sub OpenFile(pathOrUrl As String)
            Try
                Process.Start(pathOrUrl)
            Catch ex As Exception
                Logger.Log.w($"OpenFile {pathOrUrl}: {ex.Message}")
            End Try
        End Sub

        Public Shared Function GetTimestamp() As String
            Return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()
        End Function

        Public Shared Function GetVer(version As Version) As String
            Return $"{version.Major}.{version.Minor}.{version.Build}"
        End Function

        ''' <summary>"0.0.0" for a file that carries no version.</summary>
        Public Shared Function GetFileVersion(file As String) As String
            Dim info = FileVersionInfo.GetVersionInfo(file)
            Return $"{info.FileMajorPart}.{info.FileMinorPart}.{info.FileBuildPart}"
        End Function

        ''' <summary>
        ''' Calls back on the calling (UI) thread every interval with the total time so far, until the
        ''' callback returns True, or once when repeats is False.
        ''' </summary>
        Public Shared Sub ScheduledTimerWithInterval(interval As Integer, repeats As Boolean, callback As Func(Of Long, Boolean))
            Dim timer As New Windows.Forms.Timer With {.Interval = interval}
            Dim total As Long = 0
            AddHandler timer.Tick, Sub()
                                       total += interval
                                       If callback(total) OrElse Not repeats Then timer.Dispose()
                                   End Sub
            timer.Start()
        End Sub

        Public Shared Function ParseJson(text As String) As Newtonsoft.Json.Linq.JToken
            Return Newtonsoft.Json.Linq.JToken.Parse(text)
        End Function

        Public Shared Function GetOSGUID() As String
            Return Guid.Parse(MD5(Environment.MachineName, 32)).ToString()
        End Function
    End Class

    Public NotInheritable Class HardwareInfo
        Public Shared Function FingerPrint() As String
            Return Utils.MD5($"{Environment.MachineName}|{Environment.ProcessorCount}|{Environment.OSVersion}", 32)
        End Function
    End Class

    Public NotInheritable Class DpiHelper
        <DllImport("user32.dll")>
        Private Shared Function SetProcessDPIAware() As Boolean
        End Function

        Public Shared Sub SetDpiAware()
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then SetProcessDPIAware()
        End Sub
    End Class

    Public NotInheritable Class MessageHelper
        Public Enum EncodeMethod
            [Default]
        End Enum

        <StructLayout(LayoutKind.Sequential)>
        Private Structure COPYDATASTRUCT
            Public dwData As IntPtr
            Public cbData As Integer
            Public lpData As IntPtr
        End Structure

        ''' <summary>Stands in for the parent's window: the text goes out as one line on standard output.</summary>
        Public Shared Sub Send(hwnd As IntPtr, text As String)
            Console.Out.WriteLine(text)
            Console.Out.Flush()
        End Sub

        ''' <summary>The UTF-16 text of the COPYDATASTRUCT of a WM_COPYDATA message.</summary>
        Public Shared Function GetWindowMessage(m As Message, method As EncodeMethod) As String
            Dim data = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
            Return Marshal.PtrToStringUni(data.lpData, data.cbData \ 2).TrimEnd(ChrW(0))
        End Function
    End Class

    Public NotInheritable Class Lang
        Public Shared Property CurrentLanguageName As String = "English"

        ''' <summary>The folder of language files; the stand-in has none to load.</summary>
        Public Shared Sub Init(folder As String)
            Logger.Log.i($"Lang.Init: '{folder}'")
        End Sub
    End Class

    Public NotInheritable Class GraphicsHelper
        Public Structure ArcRadiusF
            Public Radius As Single

            Public Sub New(radius As Single)
                Me.Radius = radius
            End Sub
        End Structure

        ''' <summary>A rounded rectangle whose corner radii are scaled by the two DPI rates.</summary>
        Public Shared Function CreateRoundPath(rect As RectangleF, radius As ArcRadiusF, dpiWRate As Single, dpiHRate As Single) As GraphicsPath
            Dim w = Math.Min(radius.Radius * dpiWRate * 2, rect.Width)
            Dim h = Math.Min(radius.Radius * dpiHRate * 2, rect.Height)
            Dim path As New GraphicsPath()
            If w <= 0 OrElse h <= 0 Then
                path.AddRectangle(rect)
                Return path
            End If
            path.AddArc(rect.X, rect.Y, w, h, 180, 90)
            path.AddArc(rect.Right - w, rect.Y, w, h, 270, 90)
            path.AddArc(rect.Right - w, rect.Bottom - h, w, h, 0, 90)
            path.AddArc(rect.X, rect.Bottom - h, w, h, 90, 90)
            path.CloseFigure()
            Return path
        End Function
    End Class
End Namespace
