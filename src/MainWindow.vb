Imports Zenvitor.CommUtilities
Imports Zenvitor.CommUtilities.Native
Imports Zenvitor.CommUtilities.Native.Unlimited
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Timers

''' <summary>
''' Runs as a hidden helper window for a parent process. The parent passes its window handle,
''' process id, language and caller on the command line as a "PDFArgs=" query string. The
''' constructor checks the parent, loads settings, starts authorization and wires passport events.
''' OnShown sends this window's handle to the parent, starts timers for report saving, parent
''' watching, a polled "client" command file, behavior upload and a one-shot advertisement launch,
''' and writes the license and store-URL files. Commands arrive as window messages through
''' DefWndProc or as lines of the client file, and both reach ProcessWindowsMessageAsync on the
''' form's thread. DetectParentProcess ends the application once the parent is gone.
''' </summary>
Public Class MainWindow
    ''' <summary>
    ''' Set only when the caller value starts with "arg". Once set, the parent must pass
    ''' IsValidParentProcess or this process exits.
    ''' </summary>
    ReadOnly m_online_args As OnlineArgs = Nothing
    ''' <summary>
    ''' True only after online args have been parsed and validated. It turns off trial reminders and
    ''' updates, and it makes the license status always report status01.
    ''' </summary>
    ReadOnly m_launched_by_online As Boolean = False
    ''' <summary>
    ''' Holds the whole caller value, prefix included, when it starts with "UmlimitedArgs". It is
    ''' passed as the single element of the AuthorizeCheck argument array.
    ''' </summary>
    ReadOnly m_unlimited_args As String = String.Empty
    ''' <summary>
    ''' Ids of messages already handled. A message whose JSON carries an id seen before is dropped,
    ''' so a repeated id runs once. The list only grows.
    ''' </summary>
    ReadOnly m_messages As New List(Of String)

    ''' <summary>
    ''' Shared buffer of behavior pairs, filled by action07 and drained every 10 seconds by the
    ''' upload timer in OnShown. Both sides lock the list itself because the timer fires on pool
    ''' threads.
    ''' </summary>
    Shared ReadOnly _userBehaviorData As New List(Of KeyValuePair(Of Object, Object))

    ''' <summary>
    ''' Any failed check in here calls End, which stops the process at once without running
    ''' form-closing code such as PassportHelper.UnInit.
    ''' </summary>
    Sub New()
        ' DPI awareness is set before InitializeComponent so the form's controls are created with
        ' it.
        DpiHelper.SetDpiAware()
        InitializeComponent()

        ' 强制隐藏主窗口
        HideWindow()

        ' 获取命令行参数
        Dim l_args As String() = System.Environment.GetCommandLineArgs()

        ' A parse error is logged and swallowed. The handle and pid check further down then
        ' decides whether the process may continue.
        Try

            If (l_args IsNot Nothing) Then
                For Each l_arg As String In l_args
                    ' Only arguments with the "PDFArgs=" prefix are read. If there are several,
                    ' each one is parsed in turn and later values overwrite Config.
                    If (l_arg.StartsWith("PDFArgs=")) Then
                        l_arg = l_arg.Replace("PDFArgs=", "")
                        Logger.Log.i(String.Format("Args: {0}", l_arg))
                        Dim l_dict = Utils.ParseQueryStringToDictionary(l_arg)

                        If (l_dict IsNot Nothing) Then

                            ' 获取父窗口设置的语言
                            Config.ParentLang = Utils.GetValueFromDictionary(l_dict, "plang", 10)

                            ' 获取父窗口句柄
                            Config.ParentWindowHandle = Utils.GetValueFromDictionary(l_dict, "pptr", 0)

                            ' A missing pid defaults to 0. That skips the lookup here, and the
                            ' handle and pid check below then ends the process.
                            Config.ParentProcessID = Utils.GetValueFromDictionary(l_dict, "pid", 0)

                            If (Config.ParentProcessID > 0) Then
                                ' GetProcess sleeps one second first, so construction takes at
                                ' least that long whenever a pid is given.
                                Dim l_process = Me.GetProcess(Config.ParentProcessID)
                                If (l_process IsNot Nothing) Then
                                    ' The parent path is built from this program's startup folder
                                    ' plus the process name. DetectParentProcess compares against
                                    ' this exact path to confirm the same parent is still running.
                                    Config.ParentProcessFileName = Path.Combine(Application.StartupPath, l_process.ProcessName + ".exe")
                                Else
                                    ' GetProcess returns Nothing only when no process with that id
                                    ' could be opened. In that case the pid is passed to
                                    ' KillProcess and this process ends.
                                    Logger.Log.w(String.Format("Kill invalid process: {0}", Config.ParentProcessID))
                                    Utils.KillProcess(Config.ParentProcessID)
                                    End
                                End If
                            End If

                            ' 获取启动的caller
                            Dim l_caller As String = Utils.GetValueFromDictionary(l_dict, "caller", "")
                            If (Not String.IsNullOrEmpty(l_caller)) Then
                                If (l_caller.StartsWith("arg")) Then
                                    ' Replace removes "arg=" wherever it appears. A value starting
                                    ' with "arg" but lacking "=" is parsed unchanged.
                                    m_online_args = OnlineArgs.Parse(l_caller.Replace("arg=", ""))
                                End If
                                ' 获取UnlimitedArgs
                                If (l_caller.StartsWith("UmlimitedArgs")) Then
                                    m_unlimited_args = l_caller
                                End If
                            End If

                            Logger.Log.i(String.Format("ParentWindowHandle: {0}", Config.ParentWindowHandle))
                            Logger.Log.i(String.Format("ParentProcessID: {0}", Config.ParentProcessID))
                            Logger.Log.i(String.Format("ParentProcessFileName: {0}", Config.ParentProcessFileName))
                            Logger.Log.i(String.Format("AppVersion: {0}", Config.AppVersion))

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' 获取应用类型
        Config.AppType = Utils.INI.GetINI("Main", "AppType", "", Config.ConfigFile)

        ' 获取官网连接尾部
        Config.PackageType = Utils.INI.GetINI("Main", "PackageType", "0", Config.ConfigFile)

        ' 获取产品ID
        Config.CommonType = Utils.INI.GetINI("Main", "CommonType", "0", Config.ConfigFile)

        ' Online args override the three INI values read just above, so this block must stay after
        ' those reads.
        Try
            If (m_online_args IsNot Nothing) Then
                Logger.Log.i(String.Format("OnlineArgs: {0}", m_online_args.ToString()))
                If (Not m_online_args.IsValidParentProcess()) Then
                    Logger.Log.w("Invalid online args, exit")
                    ' An online launch whose parent fails validation kills the parent and also
                    ' ends this process.
                    Utils.KillProcess(Config.ParentProcessID)
                    End
                Else
                    m_launched_by_online = True
                    ' The online channel replaces AppType, and both package and common type are
                    ' forced to "0".
                    Config.AppType = m_online_args.Channel
                    Config.PackageType = "0"
                    Config.CommonType = "0"
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try


        Try
            ' Without a positive handle and pid there is no parent to report to. The process ends
            ' here, before authorization and passport setup.
            If Config.ParentWindowHandle <= 0 OrElse Config.ParentProcessID <= 0 Then
                Logger.Log.w("Invalid handle or pid, exit")
                End
            End If

            If Not String.IsNullOrEmpty(m_unlimited_args) Then
                NativeUnlimited.AuthorizeCheck(False, New String() {m_unlimited_args})
            Else
                NativeUnlimited.AuthorizeCheck(False, Nothing)
            End If

            ' Every activation change is pushed to the parent immediately through
            ' SendActivateInfoToApp.
            AddHandler PassportHelper.OnPassportActivatedStatusChanged, Sub()
                                                                            SendActivateInfoToApp()
                                                                        End Sub

            AddHandler PassportHelper.OnPassportInfoLoaded, Sub()
                                                                ' BeginInvoke queues ShowTrial onto the form's
                                                                ' thread without waiting for it to run.
                                                                BeginInvoke(Sub()
                                                                                ShowTrial()
                                                                            End Sub)
                                                            End Sub

            ' Both handlers are attached before Init, so any event raised during Init is already
            ' handled.
            PassportHelper.Init(Config.ParentWindowHandle)

            ' The cloud converter calls this delegate to get client identity. A fixed API token
            ' marked activated is returned in two cases: when specialID is asked for, or when the
            ' user is activated but has no identity token. Otherwise the user's own token and real
            ' activation state are returned.
            ZenvitorPDFUtils.Processors.CloudPDFConvert.GetClientInfo = Function(specialID As Boolean)
                                                                              Dim token = PassportHelper.UserIdentityToken
                                                                              If (specialID OrElse (String.IsNullOrEmpty(token) AndAlso PassportHelper.IsActivated)) Then
                                                                                  Return New ZenvitorPDFUtils.Processors.CloudPDFConvert.ClientInfo With {
                                                                                           .brand = Application.CompanyName,
                                                                                           .appName = CommInfo.AppInfo.Name,
                                                                                           .appLangCode = CommInfo.AppInfo.LanguageCode,
                                                                                           .appVersion = CommInfo.AppInfo.Version,
                                                                                           .osGuid = HardwareInfo.FingerPrint(),
                                                                                           .idToken = "API_TOKEN_PLACEHOLDER",
                                                                                           .isActivated = True,
                                                                                           .isApiToken = True
                                                                                        }
                                                                              Else
                                                                                  Return New ZenvitorPDFUtils.Processors.CloudPDFConvert.ClientInfo With {
                                                                                           .brand = Application.CompanyName,
                                                                                           .appName = CommInfo.AppInfo.Name,
                                                                                           .appLangCode = CommInfo.AppInfo.LanguageCode,
                                                                                           .appVersion = CommInfo.AppInfo.Version,
                                                                                           .osGuid = HardwareInfo.FingerPrint(),
                                                                                           .idToken = token,
                                                                                           .isActivated = PassportHelper.IsActivated,
                                                                                           .isApiToken = False
                                                                                        }
                                                                              End If
                                                                          End Function
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shrinks the form to an invisible 1x1 topmost window that does not appear in the taskbar. It
    ''' still owns a real handle that can receive messages.
    ''' </summary>
    Private Sub HideWindow()
        Me.Size = New Drawing.Size(1, 1)
        Me.Opacity = 0
        Me.ShowInTaskbar = False
        Me.Icon = Config.Icon
        Me.Text = My.Application.Info.ProductName
        Me.TopMost = True
    End Sub

    ''' <summary>
    ''' Errors from the lookup or from reading MainModule are swallowed. In the second case the
    ''' process object is already assigned and is still returned.
    ''' </summary>
    Private Function GetProcess(pid As Integer) As Process
        Thread.Sleep(1000)
        Dim l_process As Process = Nothing
        Try
            l_process = Process.GetProcessById(pid)
            If Not l_process Is Nothing Then
                Logger.Log.i(String.Format("{0}: {1}", l_process.Id, l_process.MainModule.FileName))
            End If
        Catch ex As Exception
        End Try
        Return l_process
    End Function


    ''' <summary>
    ''' Opens the conversion dialog modally, owned by the parent's window. A source file that does
    ''' not exist makes the method return without any notice.
    ''' </summary>
    Public Sub PdfToXXX(actionType As String, src As String, pass As String, langs As String, ranges As String, dst As String)

        If Not File.Exists(src) Then
            Return
        End If

        ' The action is matched case-insensitively. A Nothing action falls into Case Else.
        Select Case actionType?.ToLowerInvariant()
            ' These actions produce a single PDF, so dst is a file path. A dst that is supplied is
            ' used as given and its folder is not created.
            Case "word-to-pdf", "excel-to-pdf", "ppt-to-pdf", "image-to-pdf", "ocr2"
                ' pdf2img不接受指定文件名
                If String.IsNullOrWhiteSpace(dst) Then
                    ' The default folder is the temp path plus "DormemexPDF_", falling back to the
                    ' desktop. The result looks like "<temp>\DormemexPDF_\<timestamp>.pdf". If
                    ' neither folder can be created, nothing is converted.
                    dst = Path.Combine(System.IO.Path.GetTempPath(), "DormemexPDF_")
                    Try
                        Directory.CreateDirectory(dst)
                    Catch ex As Exception
                        dst = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                        Try
                            Directory.CreateDirectory(dst)
                        Catch ex1 As Exception
                            Return
                        End Try
                    End Try
                    dst = Path.Combine(dst, Utils.GetTimestamp() & ".pdf")
                End If
            ' Every other action treats dst as an output folder. That folder is created whether it
            ' was supplied or defaulted, with the same desktop fallback and a silent return if
            ' both fail.
            Case Else
                If String.IsNullOrWhiteSpace(dst) Then
                    dst = Path.Combine(System.IO.Path.GetTempPath(), "DormemexPDF_")
                End If
                Try
                    Directory.CreateDirectory(dst)
                Catch ex As Exception
                    dst = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                    Try
                        Directory.CreateDirectory(dst)
                    Catch ex1 As Exception
                        Return
                    End Try
                End Try

                ' The trial reminder is shown only for these folder-output actions, and before the
                ' dialog opens.
                ShowTrial()
        End Select

        ' Using disposes the dialog once ShowDialog returns. WindowWrapper lets the parent's raw
        ' handle act as the dialog's owner.
        Using win_convert As New PdfToXXX()
            win_convert.Action = actionType
            win_convert.Src = src
            win_convert.Password = pass
            win_convert.Langs = langs
            win_convert.Ranges = ranges
            win_convert.Dst = dst
            win_convert.ShowDialog(New WindowWrapper(Config.ParentWindowHandle))
        End Using
    End Sub

    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Try
            ' Only message number 74 is decoded as text and handed on. Every message, that one
            ' included, still goes to the base handler, and decode errors are ignored.
            If (m.Msg = 74) Then
                ' 获取message
                Dim message As String = MessageHelper.GetWindowMessage(m, MessageHelper.EncodeMethod.Default)
                ReceivedWindowsMessageFromApp(message)
            End If
        Catch ex As Exception
        End Try
        MyBase.DefWndProc(m)
    End Sub


    ''' <summary>
    ''' Duplicate keys from separate calls stay as separate pairs in the buffer until the upload
    ''' timer merges them.
    ''' </summary>
    Private Shared Sub SubmitUserBehaviorData(dict As Dictionary(Of Object, Object))
        SyncLock _userBehaviorData
            _userBehaviorData.AddRange(dict)
        End SyncLock
    End Sub

    Public Sub ReceivedWindowsMessageFromApp(message As String)
        ' A fresh worker per message lets the window procedure return at once. The real work is
        ' then marshaled back to the form's thread.
        Dim l_worker As New BackgroundWorker()
        AddHandler l_worker.DoWork, AddressOf ProcessWindowsMessage
        l_worker.RunWorkerAsync(message)
    End Sub

    Private Sub ProcessWindowsMessage(sender As Object, e As DoWorkEventArgs)
        ' Invoke blocks the calling thread until the form's thread has run the handler, so
        ' commands run one at a time there. The client-file timer also calls this directly, with
        ' sender Nothing.
        Invoke(Sub()
                   ProcessWindowsMessageAsync(e.Argument.ToString())
               End Sub)
    End Sub

    ''' <summary>
    ''' 处理主程序过来的窗体消息
    ''' </summary>
    ''' <param name="message"></param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub ProcessWindowsMessageAsync(message As String)
        ' The action name comes from text matching action\d+, and the payload from the
        ' brace-enclosed part. A message with no braces leaves l_dict as Nothing.
        Try

            ' 获取消息头
            ' message: action01
            Dim validMsg As String = Utils.RegexGet(message, "action\d+", True)
            Logger.Log.i(String.Format("ReceivedMessage: {0}, ValidMessage: {1}", message, validMsg))

            ' 获取有效data
            Dim validData = Utils.RegexGet(message, "\{.*\}", True)
            Logger.Log.i(String.Format("ValidData: {0}", validData))

            Dim l_dict As IDictionary(Of String, String) = Nothing

            ' 处理拿到的数据
            If (Not String.IsNullOrWhiteSpace(validData)) Then
                ' Backslashes are doubled before parsing, so Windows paths such as C:\a.pdf come
                ' through as literal backslashes instead of JSON escapes.
                l_dict = JsonConvert.DeserializeObject(Of IDictionary(Of String, String))(validData.Replace("\", "\\"))
                ' Only messages that carry an id are de-duplicated. Messages without one are
                ' always processed.
                If l_dict?.ContainsKey("id") Then
                    Dim l_msg_id = l_dict("id")
                    If (Me.m_messages.Contains(l_msg_id)) Then
                        Return
                    Else
                        Me.m_messages.Add(l_msg_id)
                    End If
                End If
            End If


            ' Unknown or missing action names have no effect, and action02 does nothing.
            Select Case validMsg
                Case "action01"
                    ' On a normal launch, a user who is not logged in and not activated, with
                    ' package type "2", gets the trial reminder instead of the login. Activation
                    ' info is sent after either one. Online launches open the support URL instead.
                    If Not m_launched_by_online Then
                        If Not PassportHelper.IsLogged AndAlso Not PassportHelper.IsActivated AndAlso Config.PackageType = "2" Then
                            ShowTrial()
                        Else
                            PassportHelper.DisplayPassportAccountLogin()
                        End If
                        SendActivateInfoToApp()
                    Else
                        Utils.OpenFile(CommInfo.UrlInfo.Support)
                    End If
                Case "action02"
                Case "action03"
                    ' Attaches every file under the log folder and its subfolders, then submits.
                    ' If the folder is missing, the exception is logged and no feedback is sent.
                    For Each l_file In New DirectoryInfo(Zenvitor.CommUtilities.Config.UserAppLogDir).EnumerateFiles("*", SearchOption.AllDirectories)
                        Feedback.AddLogFile(l_file.FullName, True)
                    Next
                    Feedback.SubmitFeedback()
                Case "action04"
                    If Not m_launched_by_online Then
                        ' The parent executable is both the program the updater kills and the one
                        ' it restarts. This is skipped for online launches.
                        Updater.KillAppFullPaths = New String() {Config.ParentProcessFileName}
                        Updater.StartAppFullPath = Config.ParentProcessFileName
                        Updater.Check()
                    End If
                Case "action05"
                    If (l_dict IsNot Nothing) Then
                        ' Single-letter keys map to action (f), source (s), password (p),
                        ' languages (l), ranges (m) and destination (d). A missing key becomes an
                        ' empty string.
                        Dim action_type = If(l_dict?.ContainsKey("f"), l_dict("f"), "")
                        Dim action_src = If(l_dict?.ContainsKey("s"), l_dict("s"), "")
                        Dim action_pass = If(l_dict?.ContainsKey("p"), l_dict("p"), "")
                        Dim action_langs = If(l_dict?.ContainsKey("l"), l_dict("l"), "")
                        Dim action_ranges = If(l_dict?.ContainsKey("m"), l_dict("m"), "")
                        Dim action_dst = If(l_dict?.ContainsKey("d"), l_dict("d"), "")
                        PdfToXXX(action_type, action_src, action_pass, action_langs, action_ranges, action_dst)
                    End If

                Case "action06"
                    PassportHelper.DisplayPurchase()

                Case "action07"
                    ' 上报用户埋点数据
                    Dim dict As New Dictionary(Of Object, Object)

                    ' All keys except "id" are copied. Without a JSON payload l_dict is Nothing,
                    ' so this loop throws and the catch below logs the exception.
                    For Each kvp In l_dict
                        If (Not kvp.Key = "id") Then
                            If (dict.ContainsKey(kvp.Key)) Then
                                dict(kvp.Key) = kvp.Value
                            Else
                                dict.Add(kvp.Key, kvp.Value)
                            End If
                        End If
                    Next

                    If (dict?.Count > 0) Then
                        SubmitUserBehaviorData(dict)
                    End If
            End Select

        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

    End Sub

    ''' <summary>
    ''' 发送消息到主进程
    ''' </summary>
    ''' <param name="msg">消息内容</param>
    Public Shared Sub SendMessage(ByVal msg)
        ' Every outgoing message gets the "dormemex:" prefix; for example "status01:x" is sent as
        ' "dormemex:status01:x". Nothing is sent while the handle is 0.
        msg = "dormemex:" & msg
        If (Not Config.ParentWindowHandle = 0) Then
            MessageHelper.Send(Config.ParentWindowHandle, msg)
        End If
    End Sub

    ''' <summary>
    ''' Status is status00 when not registered, status01 for online launches or active
    ''' registrations, and status02 for expired registrations. It is sent to the parent and written,
    ''' with dates and a hash, to the cache file.
    ''' </summary>
    Private Sub SendActivateInfoToApp()
        Dim l_is_registered As Boolean = PassportHelper.IsActivated
        Dim l_is_registered_with_actkey As Boolean = PassportHelper.IsActivatedByActivateKey
        Dim l_is_expired As Boolean = PassportHelper.IsExpired
        Try
            Dim l_user_email As String = PassportHelper.UserEmail
            Dim l_start_time As String = Nothing
            Dim l_end_time As String = Nothing
            ' Online launches and activate-key activations get a fallback email if none is set,
            ' plus fixed start and end values. All other users get dates only from PassportHelper.
            If (m_launched_by_online) Then
                l_user_email = If(l_user_email, "online@vendor.example")
                l_start_time = "1577836800"
                l_end_time = New DateTime(2025, 1, 1).ToLocalTime().ToString()
            ElseIf (l_is_registered) Then
                If (l_is_registered_with_actkey) Then
                    l_user_email = If(l_user_email, "key@vendor.example")
                    l_start_time = "1577836800"
                    l_end_time = New DateTime(2025, 1, 1).ToLocalTime().ToString()
                End If
            End If

            Dim l_status As String = "status00" '未注册
            If (m_launched_by_online) Then
                l_status = "status01" 'OEM
            ElseIf (l_is_registered) Then
                If (l_is_expired) Then
                    l_status = "status02"
                Else
                    l_status = "status01"
                End If
            End If
            ' A Nothing email concatenates as empty, giving for example "status00:".
            SendMessage(l_status + ":" + l_user_email)

            Dim l_ActiveTime As Double
            ' The base is 1970-01-01 taken as UTC and converted to local time. The start value is
            ' a count of seconds added to that base; for example "86400" gives the next day. A
            ' missing or non-numeric value adds 0 seconds.
            Dim l_ActivatedDateTime As DateTime = New DateTime(1970, 1, 1).ToLocalTime()
            Dim l_ExpiredDateTime As DateTime
            Dim l_start_time_str = If(String.IsNullOrEmpty(PassportHelper.ActivatedDate), l_start_time, PassportHelper.ActivatedDate)
            Dim l_activationTime As DateTime = l_ActivatedDateTime.AddSeconds(If(Double.TryParse(l_start_time_str, l_ActiveTime), l_ActiveTime, 0.0))
            Dim l_StartTime As String = l_activationTime.ToString("yyyy-MM-dd")
            ' The expiry is PassportHelper.ExpireDate, or the fixed end value when that is empty.
            ' If neither parses as a date, it falls back to the 1970 base, so StartTime and
            ' EndTime then print the same day.
            Dim l_expire_date_time As DateTime = If(DateTime.TryParse(If(String.IsNullOrEmpty(PassportHelper.ExpireDate), l_end_time, PassportHelper.ExpireDate), l_ExpiredDateTime), l_ExpiredDateTime, l_ActivatedDateTime)
            Dim l_EndTime As String = l_expire_date_time.ToString("yyyy-MM-dd")

            ' The hash covers email, dates and status wrapped in fixed strings. Changing any
            ' field, or the order in which they are joined, changes every Code produced.
            Dim l_Code As String = Utils.MD5("SALT_PREFIX_PLACEHOLDER" + l_user_email + "PDF5.0" + l_StartTime + l_EndTime + "319204" + l_status + "SALT_SUFFIX_PLACEHOLDER", 32)

            Dim l_sb As New StringBuilder
            l_sb.AppendLine("UserName:" & l_user_email & ";")
            l_sb.AppendLine("StartTime:" & l_StartTime & ";")
            l_sb.AppendLine("EndTime:" & l_EndTime & ";")
            l_sb.AppendLine("Licence:" & l_status & ";")
            l_sb.AppendLine("Code:" & l_Code & ";")

            Dim l_cache_file As String = Path.Combine(Zenvitor.CommUtilities.Config.UserAppDataPath, "cache")

            ' Any old file is deleted first. A failed delete is ignored and the write loop below
            ' overwrites the file anyway.
            If File.Exists(l_cache_file) Then
                Try
                    File.Delete(l_cache_file)
                Catch ex As Exception
                End Try
            End If

            ' The write is tried up to 10 times, 100 ms apart. The When filter lets the tenth
            ' failure escape to the outer empty Catch, so a file that cannot be written is
            ' silently skipped.
            For l_try = 1 To 10
                Try
                    IO.File.WriteAllText(l_cache_file, l_sb.ToString())
                    Exit For
                Catch ex As Exception When l_try < 10
                    Thread.Sleep(100)
                End Try
            Next
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Passport cleanup runs on normal close, including the Application.Exit call from
        ' DetectParentProcess.
        PassportHelper.UnInit()
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The handle is sent only once the window exists, so the parent can address its messages
        ' to this window.
        SendMessage(String.Format("handle:{0}", Me.Handle.ToString()))

        Try
            ' 初始化上报计时器
            Utils.ScheduledTimerWithInterval(30000, True, AddressOf SaveReportData)

            ' 检测父进程
            Utils.ScheduledTimerWithInterval(3000, True, AddressOf DetectParentProcess)

            AddHandler (New System.Timers.Timer() With {.Enabled = True, .Interval = 500}).Elapsed,
                Sub(o, args)
                    ' Every 500 ms the client file is opened with DeleteOnClose, so it is removed
                    ' after reading and each command line runs once. A missing file is ignored.
                    ' Each nonblank line goes through the same path as a window message. This
                    ' timer does not marshal its own tick, so ticks run on pool threads.
                    Dim l_lines As New List(Of String)
                    Dim l_client_file As String
                    Try
                        l_client_file = Path.Combine(Zenvitor.CommUtilities.Config.UserAppDataPath, "client")
                        Using l_stream As New FileStream(l_client_file, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
                            Using l_reader As New StreamReader(l_stream, Encoding.UTF8)
                                While Not l_reader.EndOfStream
                                    l_lines.Add(l_reader.ReadLine())
                                End While
                            End Using
                        End Using
                    Catch ex As Exception
                    End Try
                    For Each l_line As String In l_lines
                        If Not String.IsNullOrWhiteSpace(l_line) Then
                            ProcessWindowsMessage(Nothing, New DoWorkEventArgs(l_line))
                        End If
                    Next
                End Sub

            ' 初始化用户行为上报
            Dim behavior_upload_timer As New System.Timers.Timer()
            behavior_upload_timer.Enabled = True
            behavior_upload_timer.Interval = 10000
            AddHandler behavior_upload_timer.Elapsed,
                Sub(o, args)
                    ' Duplicate keys are merged. Integer values are summed; for example
                    ' "clicks"="2" then "clicks"="3" gives 5. Other values are combined with +=,
                    ' which joins two strings, and a failure keeps the earlier value.
                    Dim l_data As New Dictionary(Of Object, Object)
                    SyncLock _userBehaviorData
                        If _userBehaviorData.Count > 0 Then
                            For Each l_kvp In _userBehaviorData
                                If l_data.ContainsKey(l_kvp.Key) Then
                                    Dim l_old_value, l_new_value As Integer
                                    If Integer.TryParse(l_data(l_kvp.Key), l_old_value) AndAlso Integer.TryParse(l_kvp.Value, l_new_value) Then
                                        l_data(l_kvp.Key) = l_old_value + l_new_value
                                    Else
                                        Try
                                            l_data(l_kvp.Key) += l_kvp.Value
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    l_data.Add(l_kvp.Key, l_kvp.Value)
                                End If
                            Next
                        End If
                        ' The buffer is cleared while still locked. The submit below runs outside
                        ' the lock, so action07 is not blocked while it runs.
                        _userBehaviorData.Clear()
                    End SyncLock
                    If l_data.Count > 0 Then
                        Report.SubmitUserBehaviorData(l_data)
                    End If
                End Sub

            ' 初始化广告展示
            Dim l_advs_timer As New System.Timers.Timer() With
                {
                    .AutoReset = False,
                    .Interval = 30000,
                    .SynchronizingObject = Me
            }
            ' One-shot, 30 seconds after showing. SynchronizingObject runs this handler on the
            ' form's thread, and errors from the advertisement launch are ignored.
            AddHandler l_advs_timer.Elapsed, Sub(o, args)
                                                 l_advs_timer?.Stop()
                                                 Try
                                                     AdvertisementService.RunActiveExeAsync()
                                                 Catch ex As Exception

                                                 End Try
                                             End Sub
            l_advs_timer.Start()

            ' The order URL is swapped for the product's store URL only long enough to write the
            ' "url" file. Finally restores the original even if the lookup or the write fails.
            Dim l_order = CommInfo.UrlInfo.Order
            Try
                Dim l_product = CommProduct.GetProductInfo(CommProduct.enumProductID.PDF, "zh", Config.AppType)
                CommInfo.UrlInfo.Order = l_product.StoreUrl

                Dim l_url_file As String = IO.Path.Combine(Zenvitor.CommUtilities.Config.UserAppDataPath, "url")
                If (IO.File.Exists(l_url_file)) Then
                    Try
                        IO.File.Delete(l_url_file)
                    Catch ex As Exception
                    End Try
                End If

                ' Same retry pattern as the cache file: up to 10 tries, 100 ms apart, with the
                ' last failure escaping to the outer catch, which logs it.
                For l_try = 1 To 10
                    Try
                        IO.File.WriteAllText(l_url_file, CommInfo.UrlInfo.Order)
                        Exit For
                    Catch ex As Exception When l_try < 10
                        Thread.Sleep(100)
                    End Try
                Next
            Finally
                CommInfo.UrlInfo.Order = l_order
            End Try
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' Activation info is always sent once at startup, whether or not any passport event fires.
        SendActivateInfoToApp()

        If Not m_launched_by_online Then
            Updater.KillAppFullPaths = New String() {Config.ParentProcessFileName}
            Updater.StartAppFullPath = Config.ParentProcessFileName
            ' Only normal launches check for updates, with the parent as both the program to kill
            ' and the one to restart.
            Updater.CheckSilent()
        End If
    End Sub


    ''' <summary>
    ''' The reminder appears only for normal launches whose passport is not activated.
    ''' </summary>
    Private Sub ShowTrial()
        If Not m_launched_by_online Then
            If (Not PassportHelper.IsActivated) Then
                PassportHelper.DisplayPassportTrialReminder(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every 30 seconds from OnShown and always returns False.
    ''' </summary>
    Private Function SaveReportData(total_interval As Long) As Boolean
        Report.SaveReport()
        Return False
    End Function

    ''' <summary>
    ''' Runs every 3 seconds. The parent counts as gone if the lookup throws, if it has exited, or
    ''' if its path built from the startup folder no longer matches the recorded one (compared
    ''' case-insensitively), as when the pid now belongs to another program. Returns True when
    ''' exiting.
    ''' </summary>
    Private Function DetectParentProcess(total_interval As Long) As Boolean
        Dim l_is_exit As Boolean = False
        Try
            Dim l_process = Process.GetProcessById(Config.ParentProcessID)
            If (l_process Is Nothing OrElse l_process.HasExited OrElse Path.Combine(Application.StartupPath, l_process.ProcessName + ".exe").ToLower() <> Config.ParentProcessFileName.ToLower()) Then
                l_is_exit = True
            Else
                l_is_exit = False
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
            l_is_exit = True
        End Try

        If (l_is_exit) Then
            Logger.Log.w("Exit core services")
            ' Application.Exit closes the form normally, so OnFormClosed still runs, unlike the
            ' End calls in the constructor.
            Application.Exit()
        End If
        Return l_is_exit
    End Function
End Class
