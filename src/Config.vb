' Holds process-wide shared settings layered over the base Config class: product identity, icon,
' versions, language and the paths of the config and log files. Versions come from the assembly,
' except that AppVersion prefers the file version of the parent process's executable. The stored
' language code flows through ParentLang into AppLanguage and AppInfo, and assigning ParentLang
' raises OnLanguageChanged. ParentProcessFileName and ParentLang should be set before AppVersion
' or AppInfo are read, or their defaults apply.
Imports System.IO
Imports Zenvitor.CommUtilities
Public Class Config
    Inherits Zenvitor.CommUtilities.Config
    Private Shared _AppID As CommProduct.enumProductID = CommProduct.enumProductID.DormemexPDF
    Private Shared _Icon As Icon = My.Resources.apowerpdf
    Public Shared ReadOnly Property AppID() As CommProduct.enumProductID
        Get
            Return _AppID
        End Get
    End Property

    Public Shared ReadOnly Property Icon() As Icon
        Get
            Return _Icon
        End Get
    End Property

    Public Shared ReadOnly Property Version() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared ReadOnly Property AppVersion() As String
        Get
            ' Starts from the assembly version and keeps it unless the parent executable exists
            ' and reports a usable version. Exceptions from the file check or the version read are
            ' swallowed, which leaves the assembly value in place.
            Dim ret As String = Utils.GetVer(My.Application.Info.Version)
            Try
                If File.Exists(ParentProcessFileName) Then
                    Dim ver2 = Utils.GetFileVersion(ParentProcessFileName)
                    ' A result of "0.0.0" is treated as having no version information, so the
                    ' assembly version is kept.
                    If ver2 <> "0.0.0" Then
                        ret = ver2
                    End If
                End If
            Catch ex As Exception

            End Try
            Return ret
        End Get
    End Property

    Public Shared Event OnLanguageChanged(ByVal lang As String)
    Public Shared ReadOnly Property AppLanguage() As String
        Get
            Return Native.Lang.GetLangName(ParentLang)
        End Get
    End Property

    Public Shared ReadOnly Property AppInfo() As CommProduct.CommProductInfo
        Get
            ' Rebuilt on every read from AppID, the current language and AppType, so later changes
            ' to ParentLang or AppType show up without any refresh.
            Return CommProduct.GetProductInfo(AppID, AppLanguage, AppType)
        End Get
    End Property

    Public Shared ReadOnly Property ConfigFile() As String
        Get
            ' These paths are combined on each read from the base class's user folders, so they
            ' follow any change to those folders.
            Return Path.Combine(UserAppDataPath, "config.ini")
        End Get
    End Property

    Public Shared ReadOnly Property CoreLogFile() As String
        Get
            Return Path.Combine(UserAppLogDir, "SyroVia.log")
        End Get
    End Property

    Public Shared ReadOnly Property AppLogFile() As String
        Get
            Return Path.Combine(UserAppLogDir, "DormemexPDF_LogFile.log")
        End Get
    End Property

    ''' <summary>
    ''' Passed to GetProductInfo with AppID and the language, so changing it changes the product
    ''' info that AppInfo returns.
    ''' </summary>
    Public Shared Property AppType() As String = "saas"

    Public Shared Property PackageType() As String = "0"
    Public Shared Property CommonType() As String = "0"

    Public Shared Property ParentWindowHandle() As Integer = 0
    Public Shared Property ParentProcessID() As Integer = 0

    Public Shared Property ParentLang() As String
        Get
            ' GetLangName receives these exact strings, so editing one changes what AppLanguage
            ' and OnLanguageChanged report.
            Select Case m_parent_lang
                Case CommProduct.LangCode.French
                    Return "fr"
                Case CommProduct.LangCode.German
                    Return "de"
                Case CommProduct.LangCode.Italian
                    Return "it"
                Case CommProduct.LangCode.Spanish
                    Return "es"
                Case CommProduct.LangCode.Portugal
                    Return "pt"
                Case CommProduct.LangCode.Dutch
                    Return "nl"
                Case CommProduct.LangCode.Chs
                    Return "zh"
                Case CommProduct.LangCode.Cht
                    Return "tw"
                Case CommProduct.LangCode.Jpn
                    Return "ja"
                Case CommProduct.LangCode.Ara
                    Return "ar"
                Case CommProduct.LangCode.Czech
                    Return "cz"
                Case CommProduct.LangCode.Denmark
                    Return "dk"
                Case CommProduct.LangCode.Norway
                    Return "no"
                Case CommProduct.LangCode.Swedish
                    Return "se"
                Case CommProduct.LangCode.TUR
                    Return "tr"
                Case CommProduct.LangCode.Greek
                    Return "gr"
                Case CommProduct.LangCode.Polish
                    Return "pl"
                Case CommProduct.LangCode.Kor
                    Return "ko"
                ' Any code not listed above falls through to "en". This includes the default En_Us
                ' and unrecognized values.
                Case Else
                    Return "en"
            End Select
        End Get
        Set(ByVal value As String)
            m_parent_lang = value
            ' Handlers receive the name that GetLangName makes from the mapped short code, not the
            ' raw value just assigned. They run inside the setter. Assigning the same value again
            ' still raises the event.
            RaiseEvent OnLanguageChanged(Native.Lang.GetLangName(ParentLang))
        End Set
    End Property

    ''' <summary>
    ''' Stores the raw code exactly as assigned. Only the ParentLang getter translates it.
    ''' </summary>
    Private Shared m_parent_lang As String = CommProduct.LangCode.En_Us
    ''' <summary>
    ''' While this is empty, File.Exists is false, so AppVersion reports the assembly version.
    ''' </summary>
    Public Shared Property ParentProcessFileName() As String = String.Empty
End Class
