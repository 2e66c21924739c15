' Stand-in for the vendor's cloud conversion client (ZenvitorPDFUtils). The conversion server is a
' renderer and is not rebuilt: Convert checks its input, reports progress and writes, where the
' service would, a short text naming the action, the source, the options and the client identity.

Namespace ZenvitorPDFUtils

    Public NotInheritable Class Settings
        Public Shared Property AppActivated As Boolean
    End Class

    Public Class FileMetaInfo
        Public Property FileName As String
        Public Property Password As String
    End Class

    Public Enum EnumState
        Success
        Failed
    End Enum

    Public Class ProcessResult
        Public Property State As EnumState
        Public Property Exception As Exception
        Public Property OutputFiles As New List(Of String)
    End Class

    Public Class ProgressEventArgs
        Inherits EventArgs
        ''' <summary>In percent.</summary>
        Public Property Progress As Double
    End Class

    Public Enum enumConvertPriority
        Receipt
    End Enum

    Public Enum enumActionType
        ActionNone
        ActionPdfToWord
        ActionPdfToExcel
        ActionPdfToPpt
        ActionPdfToHtml
        ActionPdfToText
        ActionPdfToImage
        ActionOCR2
        ActionWordToPdf
        ActionExcelToPdf
        ActionPptToPdf
        ActionImageToPdf
    End Enum

    Public Class ActionOptions
        Public Property ActionType As enumActionType
        Public Property InputFiles As FileMetaInfo()
        Public Property OutputDir As String
        Public Property SuggestedOutputFile As String
    End Class
End Namespace

Namespace ZenvitorPDFUtils.Processors

    Public NotInheritable Class Actions
        Private Shared ReadOnly Names As New Dictionary(Of String, enumActionType)(StringComparer.OrdinalIgnoreCase) From {
            {"pdf-to-word", enumActionType.ActionPdfToWord}, {"pdf-to-excel", enumActionType.ActionPdfToExcel},
            {"pdf-to-ppt", enumActionType.ActionPdfToPpt}, {"pdf-to-html", enumActionType.ActionPdfToHtml},
            {"pdf-to-text", enumActionType.ActionPdfToText}, {"pdf-to-image", enumActionType.ActionPdfToImage},
            {"ocr2", enumActionType.ActionOCR2}, {"word-to-pdf", enumActionType.ActionWordToPdf},
            {"excel-to-pdf", enumActionType.ActionExcelToPdf}, {"ppt-to-pdf", enumActionType.ActionPptToPdf},
            {"image-to-pdf", enumActionType.ActionImageToPdf}}

        ''' <summary>ActionNone for a name that is no action.</summary>
        Public Shared Function GetActionType(name As String) As enumActionType
            Dim type As enumActionType
            Return If(name IsNot Nothing AndAlso Names.TryGetValue(name, type), type, enumActionType.ActionNone)
        End Function

        Public Class PdfToWord
            Public Enum OutputType
                Normal
            End Enum

            Public Class Options
                Inherits ActionOptions
                Public Property OutputType As PdfToWord.OutputType
            End Class
        End Class

        Public Class PdfToExcel
            Public Enum OutputType
                XLSX
            End Enum

            Public Class Options
                Inherits ActionOptions
                Public Property OutputType As PdfToExcel.OutputType
            End Class
        End Class

        Public Class PdfToPPT
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class PdfToHtml
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class PdfToText
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class PdfToImage
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class OCR2
            Public Class Options
                Inherits ActionOptions
                Public Property Args As Newtonsoft.Json.Linq.JToken
            End Class
        End Class

        Public Class WordToPdf
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class ExcelToPDF
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class PPTToPDF
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class

        Public Class ImageToPDF
            Public Class Options
                Inherits ActionOptions
            End Class
        End Class
    End Class

    Public Class CloudPDFConvert
        Public Class ClientInfo
            Public brand As String
            Public appName As String
            Public appLangCode As String
            Public appVersion As String
            Public osGuid As String
            Public idToken As String
            Public isActivated As Boolean
            Public isApiToken As Boolean
        End Class

        Public Class Options
            Inherits ActionOptions
            Public Property ConvertPriority As enumConvertPriority
            Public Property InnerOptions As ActionOptions
        End Class

        ''' <summary>Set by the caller: its identity, asked for on each conversion.</summary>
        Public Shared Property GetClientInfo As Func(Of Boolean, ClientInfo)

        ''' <summary>The output extension of each from-PDF action; OCR and to-PDF write SuggestedOutputFile.</summary>
        Private Shared ReadOnly Extensions As New Dictionary(Of enumActionType, String) From {
            {enumActionType.ActionPdfToWord, "docx"}, {enumActionType.ActionPdfToExcel, "xlsx"},
            {enumActionType.ActionPdfToPpt, "pptx"}, {enumActionType.ActionPdfToHtml, "html"},
            {enumActionType.ActionPdfToText, "txt"}, {enumActionType.ActionPdfToImage, "png"}}

        Private m_needOCR As Boolean

        Public Shared Function GetInstance(needOCR As Boolean) As CloudPDFConvert
            Return New CloudPDFConvert With {.m_needOCR = needOCR}
        End Function

        Public Function Convert(options As Options, progress As EventHandler(Of ProgressEventArgs), debug As EventHandler(Of Object), userState As Object) As ProcessResult
            Dim result As New ProcessResult With {.State = EnumState.Failed}
            Try
                Dim client = GetClientInfo(False)
                Dim inner = If(options.InnerOptions, options)
                Dim extension As String = Nothing
                Dim fromPdf = Extensions.TryGetValue(options.ActionType, extension) OrElse options.ActionType = enumActionType.ActionOCR2
                If options.ActionType = enumActionType.ActionNone Then Throw New NotSupportedException("Unknown action")
                For Each source In options.InputFiles
                    If Not File.Exists(source.FileName) Then Throw New FileNotFoundException("Input file not found", source.FileName)
                    If fromPdf AndAlso Not File.ReadAllText(source.FileName).StartsWith("%PDF") Then Throw New InvalidDataException($"Not a PDF file: {source.FileName}")
                Next
                For percent = 10 To 100 Step 10
                    Thread.Sleep(300)
                    progress?.Invoke(userState, New ProgressEventArgs With {.Progress = percent})
                Next
                For Each source In options.InputFiles
                    Dim output = If(extension Is Nothing, inner.SuggestedOutputFile, Path.Combine(inner.OutputDir, $"{Path.GetFileNameWithoutExtension(source.FileName)}.{extension}"))
                    Dim text As New StringBuilder()
                    text.AppendLine($"action: {options.ActionType}, ocr service: {m_needOCR}")
                    text.AppendLine($"source: {source.FileName}, password: {Not String.IsNullOrEmpty(source.Password)}")
                    text.AppendLine($"options: {TryCast(inner, Actions.OCR2.Options)?.Args?.ToString(Newtonsoft.Json.Formatting.None)}")
                    text.AppendLine($"appName: {client.appName}, appLangCode: {client.appLangCode}, isActivated: {client.isActivated}")
                    text.AppendLine($"AppActivated: {Settings.AppActivated}")
                    File.WriteAllText(output, text.ToString())
                    result.OutputFiles.Add(output)
                Next
                result.State = EnumState.Success
            Catch ex As Exception
                debug?.Invoke(userState, ex.Message)
                result.Exception = ex
            End Try
            Return result
        End Function
    End Class
End Namespace
