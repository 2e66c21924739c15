' Runs one PDF conversion in a small progress window and then shows its result. On load the form
' sets its caption from Action and starts a BackgroundWorker. The worker builds converter options
' from Src, Password, Langs, Ranges and Dst and runs the conversion. Progress and debug callbacks
' from the converter update a rounded progress bar and an error list. When the worker completes,
' the form stores Result and closes itself. FormClosed then reports a failure, hands a to-PDF or
' OCR output to the main window, or opens Dst in Explorer with the output files selected.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Zenvitor.CommUtilities.Native
Imports ZenvitorPDFUtils
Imports ZenvitorPDFUtils.Processors
Imports System.Runtime.InteropServices
Imports ZenvitorPDFUtils.Processors.Actions

Public Class PdfToXXX
    ''' <summary>
    ''' Shell interop used only by OpenFolderAndSelectFiles to turn paths into item ID lists and
    ''' open a folder with chosen items selected.
    ''' </summary>
    Private Class NativeMethods
        Private Class ExternDll
            Public Const Shell32 As String = "shell32.dll"
        End Class

        <Flags()> Public Enum FileOperationFlags As Integer
            FOF_SILENT = &H4
            FOF_NOCONFIRMATION = &H10
            FOF_ALLOWUNDO = &H40
            FOF_SIMPLEPROGRESS = &H100
            FOF_NOERRORUI = &H400
            FOF_WANTNUKEWARNING = &H4000
        End Enum

        Public Enum FileOperationType As Integer
            FO_MOVE = &H1
            FO_COPY = &H2
            FO_DELETE = &H3
            FO_RENAME = &H4
        End Enum

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure SHFILEOPSTRUCT
            Public ReadOnly hwnd As IntPtr

            <MarshalAs(UnmanagedType.U4)>
            Public ReadOnly wFunc As FileOperationType

            Public ReadOnly pFrom As String
            Public ReadOnly pTo As String
            Public ReadOnly fFlags As FileOperationFlags

            <MarshalAs(UnmanagedType.Bool)>
            Public ReadOnly fAnyOperationsAborted As Boolean

            Public ReadOnly hNameMappings As IntPtr
            Public ReadOnly lpszProgressTitle As String
        End Structure

        <Flags()> Public Enum OpenFolderAndSelectItems As Integer
            None = &H0
            Edit = &H1
            OpenDesktop = &H2
        End Enum

        ''' <summary>
        ''' PreserveSig False turns a failing HRESULT into an exception, so callers must wrap this
        ''' in Try and handle COMException.
        ''' </summary>
        <DllImport(ExternDll.Shell32, EntryPoint:="SHOpenFolderAndSelectItems", ExactSpelling:=False, CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Public Shared Sub SHOpenFolderAndSelectItems(ByVal pidlFolder As IntPtr, ByVal cidl As UInt32, <[In](), MarshalAs(UnmanagedType.LPArray)> ByVal apidl() As IntPtr, ByVal dwFlags As OpenFolderAndSelectItems)
        End Sub

        ''' <summary>
        ''' With PreserveSig False a path the shell cannot parse throws instead of returning an
        ''' error code; callers catch that and retry with ILCreateFromPath.
        ''' </summary>
        <DllImport(ExternDll.Shell32, EntryPoint:="SHParseDisplayName", ExactSpelling:=False, CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Public Shared Sub SHParseDisplayName(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal pbc As System.Runtime.InteropServices.ComTypes.IBindCtx, <Out()> ByRef ppidl As IntPtr, <[In]()> ByVal sfgaoIn As Int32, <Out()> ByRef psfgaoOut As Int32)
        End Sub

        <DllImport(ExternDll.Shell32, CharSet:=CharSet.Unicode)>
        Public Shared Function ILCreateFromPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszPath As String) As IntPtr
        End Function
    End Class

#Region "Implementation"
    Private Property text_OK As String
    Private Property text_SubmitFailed As String
    ''' <summary>
    ''' Collects every non-Nothing message from OnDebug during one conversion; BW_DoWork clears it
    ''' first, and FormClosed logs it only when the result is not Success.
    ''' </summary>
    Private ReadOnly Property errors As New List(Of String)


#End Region

#Region "Properties"
    Property Action As String
    Public Property Src As String
    Property Password As String
    Property Langs As String
    Property Ranges As String
    Public Property Dst As String
    ''' <summary>
    ''' Set by Cancel and by FormClosed; once True, OnProgress and RunWorkerCompleted stop touching
    ''' the form, so a late worker callback cannot update or close a form that is already closing.
    ''' </summary>
    Public Property Canceled As Boolean
    Public Property Result As ProcessResult
        Get
            Return m_Result
        End Get
        Private Set(ByVal value As ProcessResult)
            m_Result = value
        End Set
    End Property

    Private m_Result As ProcessResult

    Public Property Worker As BackgroundWorker
        Get
            Return m_Worker
        End Get
        Private Set(ByVal value As BackgroundWorker)
            m_Worker = value
        End Set
    End Property

    Private m_Worker As BackgroundWorker
    Private Property Progress As Double
        Get
            Return m_Progress
        End Get
        Set(ByVal value As Double)
            ' Clamps to the 0..1 range and redraws only on a real change, so repeated identical
            ' reports do not repaint. For example, 1.2 is stored as 1.0 and shown as 100 %.
            Dim newValue As Double = If(value < 0, 0, If(value > 1.0, 1.0, value))
            If m_Progress <> newValue Then
                m_Progress = newValue
                ' The setter is reached from the worker thread through OnProgress, so the label
                ' and panel are updated through Invoke on the UI thread.
                Invoke(CType(Sub()
                                 lblProgress.Text = String.Format("{0:P0}", Progress)
                                 pnlProgress.Refresh()
                             End Sub, MethodInvoker))
            End If
        End Set
    End Property

    Private m_Progress As Double
#End Region

#Region "Methods"
    Private Sub PdfToXXX_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The password is written only as asterisks, or left empty when there is none, so it never
        ' reaches the log.
        Logger.Log.i($"{Action} :: {Src}, {If(String.IsNullOrEmpty(Password), String.Empty, "******")}, {Langs}, {Ranges} ==> {Dst}")
        Result = Nothing
        Progress = 0
        Text = Lang.GetComm("Progress")
        Select Case Action?.ToLowerInvariant
            Case "word-to-pdf",
                  "excel-to-pdf",
                  "ppt-to-pdf",
                  "image-to-pdf"
                ' Drops the seven-character "-to-pdf" suffix, so "excel-to-pdf" shows as "EXCEL >>
                ' PDF".
                lblCaption.Text = $"{Action.Substring(0, Action.Length - 7).ToUpperInvariant} >> PDF"
            Case Else
                ' Other actions drop their first seven characters, so "pdf-to-word" gives "PDF >>
                ' WORD"; "ocr2" is special-cased to "PDF >> OCR".
                lblCaption.Text = String.Format("PDF >> {0}", If(String.Equals(Action, "ocr2", StringComparison.OrdinalIgnoreCase), "OCR", Action?.Substring(7))?.ToUpperInvariant)
        End Select
        ' While the worker runs, the single button acts as Cancel; RunWorkerCompleted switches its
        ' text to OK.
        btnOK.Text = Lang.GetComm("Cancel")
        text_OK = Lang.GetComm("OK")
        text_SubmitFailed = Lang.GetComm("SubmitFailed")
        ' The worker is created and started only after the captions and localized texts are set,
        ' because its completion handler reads text_OK.
        Worker = New BackgroundWorker With {.WorkerSupportsCancellation = True}
        AddHandler Worker.DoWork, AddressOf BW_DoWork
        AddHandler Worker.RunWorkerCompleted, AddressOf BW_RunWorkerCompleted
        Worker.RunWorkerAsync()
    End Sub

    Private Sub PdfToXXX_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Canceled = True
        ' Result is Nothing after a cancel or when the form closes before the worker finishes, and
        ' then nothing is reported or opened.
        If Result Is Nothing Then Return
        Dim couldFindFiles As String()
        ' On failure, the collected debug messages are logged and the exception text is shown;
        ' when there is no exception, the state name serves as both message and title.
        If Result.State <> EnumState.Success Then
            Logger.Log.e(String.Join(Environment.NewLine, errors))
            Dim exception As String = Result.Exception?.ToString()
            If String.IsNullOrWhiteSpace(exception) Then
                exception = Result.State.ToString()
            Else
                Logger.Log.e(exception)
            End If

            MessageBox.Show(Me, If(exception, Result.State.ToString()), Result.State.ToString())
        Else
            ' To-PDF and OCR actions hand their first output file to the main window with a
            ' "topdf:" or "ocr:" prefix and skip opening Explorer.
            Dim doc = Result?.OutputFiles?.FirstOrDefault
            Select Case Action?.ToLowerInvariant
                Case "word-to-pdf",
                  "excel-to-pdf",
                  "ppt-to-pdf",
                  "image-to-pdf"
                    MainWindow.SendMessage("topdf:" & doc)
                    Return
                Case "ocr2"
                    MainWindow.SendMessage("ocr:" & doc)
                    Return
            End Select
        End If

        ' For other successful actions and for failures, the reported output files are the ones to
        ' select; a missing list becomes an empty array.
        couldFindFiles = Result?.OutputFiles?.OfType(Of String)()?.ToArray
        If couldFindFiles Is Nothing Then couldFindFiles = New String() {}
        ' When the converter reported no files, fall back to the newest file in Dst whose name
        ' starts with the source's base name. For example, Src "C:\in\report.pdf" matches
        ' "report*" in Dst.
        If couldFindFiles.Length = 0 AndAlso IO.Directory.Exists(Dst) Then
            Dim file = New IO.DirectoryInfo(Dst) _
                .EnumerateFiles(IO.Path.GetFileNameWithoutExtension(Src) & "*", IO.SearchOption.TopDirectoryOnly) _
                .OrderByDescending(Function(info) info.CreationTime) _
                .FirstOrDefault()
            If file IsNot Nothing Then couldFindFiles = {file.FullName}
        End If

        OpenFolderAndSelectFiles(Dst, couldFindFiles)
    End Sub

    Private Sub PdfToXXX_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        With e.Graphics
            .SmoothingMode = SmoothingMode.AntiAlias
            .InterpolationMode = InterpolationMode.HighQualityBicubic
            .PixelOffsetMode = PixelOffsetMode.Half
            ' Draws a one-pixel black border on the form's outer edge; Width - 1 and Height - 1
            ' keep the right and bottom lines inside the client area.
            .DrawRectangle(Pens.Black, 0, 0, Width - 1, Height - 1)
        End With
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Cancel works only while the worker is busy. Canceled is set before CancelAsync and Close
        ' so that FormClosed and the worker callbacks see the form as canceled.
        If Worker.IsBusy Then
            Canceled = True
            Worker.CancelAsync()
            Close()
        End If
    End Sub

    Private Sub pnlProgress_Paint(sender As Object, e As PaintEventArgs) Handles pnlProgress.Paint
        With e.Graphics
            .SmoothingMode = SmoothingMode.AntiAlias
            .InterpolationMode = InterpolationMode.HighQualityBicubic
            .PixelOffsetMode = PixelOffsetMode.Half
            ' The corner radius is a quarter of the panel height, and the DPI ratios against 96
            ' scale the rounded path for high-DPI displays.
            Dim radius = New GraphicsHelper.ArcRadiusF(pnlProgress.Height / 4)
            Dim dpiWRate = .DpiX / 96
            Dim dpiHRate = .DpiY / 96
            Dim fullRect = RectangleF.FromLTRB(0, 0, pnlProgress.Width, pnlProgress.Height)
            Using fullPath = GraphicsHelper.CreateRoundPath(fullRect, radius, dpiWRate, dpiHRate)
                ' The track is cleared inside the full rounded path first, so the corners outside
                ' it keep the form background.
                .SetClip(fullPath)
                .Clear(Color.FromArgb(242, 242, 242))
            End Using
            ' The fill width is proportional to Progress: a 200-pixel panel at 0.45 fills 90
            ' pixels. Less than one pixel draws only the empty track.
            Dim fillWidth = pnlProgress.Width * Progress
            If fillWidth < 1 Then Exit Sub
            Dim valueRect = RectangleF.FromLTRB(0, 0, fillWidth, pnlProgress.Height)
            Using valuePath = GraphicsHelper.CreateRoundPath(valueRect, radius, dpiWRate, dpiHRate)
                ' Intersecting with the clip already set keeps the fill inside both the track's
                ' corners and its own rounded right end.
                .SetClip(valuePath, CombineMode.Intersect)
                Using fillBrush = New LinearGradientBrush(PointF.Empty, New PointF(fillWidth, 0), Color.FromArgb(95, 234, 178), Color.FromArgb(0, 166, 255))
                    .FillRectangle(fillBrush, valueRect)
                End Using

                .ResetClip()
            End Using
        End With
    End Sub

    Private Sub BW_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' An exception from DoWork becomes a failed Result, which FormClosed logs and shows. A
        ' cancel leaves it Nothing, and FormClosed then shows and opens nothing.
        If Not e.Cancelled And e.Error Is Nothing Then
            Result = CType(e.Result, ProcessResult)
        ElseIf e.Error IsNot Nothing Then
            Result = New ProcessResult With {.State = EnumState.Failed, .Exception = e.Error}
        End If

        ' Result must be set before Close, because Close raises FormClosed, which reads it. When
        ' the user already canceled, the form is closing or closed, and it is not closed again.
        If Not Canceled AndAlso Not IsDisposed Then
            btnOK.Text = text_OK
            Close()
        End If
    End Sub

    Private Sub BW_DoWork(sender As Object, e As DoWorkEventArgs)
        ' A single input file is converted, with its password passed along for encrypted PDFs.
        Dim inFiles = {New FileMetaInfo With {.FileName = Src, .Password = Password}}
        ' The outer options carry the action type, input and output directory. The Select below
        ' adds action-specific InnerOptions and leaves them unset for any other action type.
        Dim options = New CloudPDFConvert.Options With {
                .ActionType = Actions.GetActionType(Action),
                .InputFiles = inFiles,
                .OutputDir = Dst,
                .ConvertPriority = enumConvertPriority.Receipt
            }

        Dim needOCR As Boolean = False
        ' PDF-to-format actions write into the Dst folder through OutputDir. OCR and to-PDF
        ' actions treat Dst as SuggestedOutputFile and set needOCR, which selects which converter
        ' instance GetInstance returns.
        Select Case options.ActionType
            Case enumActionType.ActionPdfToWord
                options.InnerOptions = New PdfToWord.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst,
                                            .OutputType = PdfToWord.OutputType.Normal
                                       }
            Case enumActionType.ActionPdfToPpt
                options.InnerOptions = New PdfToPPT.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst
                                       }
            Case enumActionType.ActionPdfToExcel
                options.InnerOptions = New PdfToExcel.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst,
                                            .OutputType = PdfToExcel.OutputType.XLSX
                                       }
            Case enumActionType.ActionPdfToHtml
                options.InnerOptions = New PdfToHtml.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst
                                       }
            Case enumActionType.ActionPdfToText
                options.InnerOptions = New PdfToText.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst
                                       }
            Case enumActionType.ActionPdfToImage
                options.InnerOptions = New PdfToImage.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .OutputDir = Dst
                                       }
            Case enumActionType.ActionOCR2
                needOCR = True
                options.InnerOptions = New OCR2.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .SuggestedOutputFile = Dst,
                                             .Args = Zenvitor.CommUtilities.Utils.ParseJson("{""language"":""" & Langs & """, ""ranges"":""" & If(Ranges, "0") & """}")
                                            }
            Case enumActionType.ActionWordToPdf
                needOCR = True
                options.InnerOptions = New WordToPdf.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .SuggestedOutputFile = Dst
                                       }
            Case enumActionType.ActionExcelToPdf
                needOCR = True
                options.InnerOptions = New ExcelToPDF.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .SuggestedOutputFile = Dst
                                       }
            Case enumActionType.ActionPptToPdf
                needOCR = True
                options.InnerOptions = New PPTToPDF.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .SuggestedOutputFile = Dst
                                       }
            Case enumActionType.ActionImageToPdf
                needOCR = True
                options.InnerOptions = New ImageToPDF.Options With {
                                            .ActionType = Actions.GetActionType(Action),
                                            .InputFiles = inFiles,
                                            .SuggestedOutputFile = Dst
                                       }
        End Select

        ' Errors and progress are reset so a run reports only its own messages, and the activation
        ' state is refreshed just before converting.
        errors.Clear()
        Progress = 0
        Settings.AppActivated = PassportHelper.IsActivated
        ' Convert blocks this worker thread until it finishes and calls OnProgress and OnDebug
        ' along the way.
        Dim state = CloudPDFConvert _
            .GetInstance(needOCR) _
            .Convert(options, AddressOf OnProgress, AddressOf OnDebug, Nothing)
        ' When cancel was requested, e.Result is left Nothing. Because e.Cancel is never set,
        ' RunWorkerCompleted still takes its success branch and stores that Nothing as Result.
        e.Result = If(Worker.CancellationPending, Nothing, state)
    End Sub

    ''' <summary>
    ''' Synchronized takes a lock on this instance, so debug callbacks arriving on different threads
    ''' add to the shared List one at a time.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Private Sub OnDebug(sender As Object, e As Object)
        If e Is Nothing Then Return
        errors.Add(e?.ToString())
    End Sub

    Private Sub OnProgress(sender As Object, e As ProgressEventArgs)
        If Not Canceled AndAlso Not IsDisposed Then
            ' The converter reports percent from 0 to 100, scaled here to the 0..1 range the
            ' Progress setter expects. A report of 45 becomes 0.45.
            Progress = e.Progress / 100
        End If
    End Sub

    ''' <summary>
    ''' Quotes the path for an Explorer command line and optionally adds "/select,". For example,
    ''' "C:\out" with select True gives /select,"C:\out".
    ''' </summary>
    Public Shared Function ToExplorerParameter(str As String, Optional [select] As Boolean = False) As String
        Return String.Format("{0}""{1}""", If([select], "/select,", String.Empty), str)
    End Function

    ''' <summary>
    ''' A file path is turned into its folder with the file selected. A directory is opened through
    ''' the shell with any existing listed files selected. A path that exists as neither is ignored.
    ''' </summary>
    Public Shared Sub OpenFolderAndSelectFiles(parentFolderOrFile As String, ParamArray filesToSelectInFolder() As String)
        If IO.File.Exists(parentFolderOrFile) Then
            OpenFolderAndSelectFiles(IO.Path.GetDirectoryName(parentFolderOrFile), {parentFolderOrFile})
        ElseIf IO.Directory.Exists(parentFolderOrFile) Then
            Dim pidlFolder As IntPtr = IntPtr.Zero
            Try
                Try
                    Dim sfgaoIn As Int32 = 0
                    ' SHParseDisplayName throws on failure because PreserveSig is False, and the
                    ' Catch then retries with ILCreateFromPath.
                    NativeMethods.SHParseDisplayName(parentFolderOrFile, Nothing, pidlFolder, 0, sfgaoIn)
                Catch
                    pidlFolder = NativeMethods.ILCreateFromPath(parentFolderOrFile)
                End Try
                ' When the first entry to select is the folder path itself, the folder is opened
                ' with no items passed and no selection.
                If parentFolderOrFile.Equals(filesToSelectInFolder?.FirstOrDefault, StringComparison.OrdinalIgnoreCase) Then
                    NativeMethods.SHOpenFolderAndSelectItems(pidlFolder, 0, Nothing, NativeMethods.OpenFolderAndSelectItems.None)
                Else
                    Dim selectedItemIdls() As IntPtr = Nothing
                    Try
                        ' Entries that are not existing files are dropped, and each remaining path
                        ' is converted to an item ID list in the same way as the folder.
                        selectedItemIdls = filesToSelectInFolder?.Where(Function(s) IO.File.Exists(s))?.Select(Function([file])
                                                                                                                   Dim file1 As IntPtr
                                                                                                                   Try
                                                                                                                       Dim sfgaoIn As Int32 = 0
                                                                                                                       NativeMethods.SHParseDisplayName([file], Nothing, file1, 0, sfgaoIn)
                                                                                                                   Catch
                                                                                                                       file1 = NativeMethods.ILCreateFromPath([file])
                                                                                                                   End Try

                                                                                                                   Return file1
                                                                                                               End Function)?.ToArray()
                        If selectedItemIdls Is Nothing OrElse selectedItemIdls.Length = 0 Then
                            ' When no listed file exists, the folder's own ID list is passed as
                            ' the single item, with a count of 1.
                            NativeMethods.SHOpenFolderAndSelectItems(pidlFolder, 1, {pidlFolder}, NativeMethods.OpenFolderAndSelectItems.None)
                        Else
                            NativeMethods.SHOpenFolderAndSelectItems(pidlFolder, CUInt(selectedItemIdls.Length), selectedItemIdls, NativeMethods.OpenFolderAndSelectItems.None)
                        End If
                    Finally
                        ' Every ID list made for the selection is released after the shell call,
                        ' even when the call throws.
                        Array.ForEach(If(selectedItemIdls, New IntPtr() {}), Sub(item) Marshal.FreeCoTaskMem(item))
                    End Try
                End If
            Catch ex As COMException
                ' Any shell COM failure falls back to starting Explorer on the path without
                ' selecting anything. Other exceptions are swallowed, so this method does not
                ' throw to its caller.
                Process.Start("Explorer", ToExplorerParameter(parentFolderOrFile))
            Catch
            Finally
                ' The folder's ID list is freed on every path out of the method, including both
                ' fallbacks.
                Marshal.FreeCoTaskMem(pidlFolder)
            End Try
        End If
    End Sub
#End Region
End Class
