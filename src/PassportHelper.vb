' Connects the application window and Config values to the shared communication SDK and its native
' passport layer, using shared members only. Init must run first: it marks the helper as native,
' initializes CommInfo and the native layer from the builder functions, and subscribes to language
' changes and passport events, which it re-raises as its own parameterless shared events. It then
' sets the language and benefit strings. Until Init runs, IsCommNative is False, so status
' properties answer False or empty strings and most display methods do nothing. UnInit disposes
' the native layer and CommInfo.
Imports Zenvitor
Imports Zenvitor.CommUtilities

Public Class PassportHelper

#Region "Passport Events"

    ''' <summary>
    ''' Raised only from the native passport handlers that Init attaches.
    ''' </summary>
    Public Delegate Sub OnPassportActivatedStatusChangedEventHandler()
    Public Shared Event OnPassportActivatedStatusChanged As OnPassportActivatedStatusChangedEventHandler

    Public Delegate Sub OnPassportInfoLoadedEventHandler()
    Public Shared Event OnPassportInfoLoaded As OnPassportInfoLoadedEventHandler

#End Region

#Region "CommUtilities"

    Private Shared Function GetCommWindowInfo(hwnd As IntPtr) As CommUtilities.CommWindowInfo
        Return New CommUtilities.CommWindowInfo With {
            .Handle = hwnd,
            .Icon = Config.Icon
        }
    End Function

    ''' <summary>
    ''' Init sets IsCommNative to True before calling this, so the info built by Init and by the
    ''' language handler always has the Serial activate type and UpdateVIPStatusInside set.
    ''' </summary>
    Private Shared Function GetCommAppInfo() As CommUtilities.CommAppInfo
        Return New CommUtilities.CommAppInfo With {
            .AppID = Config.AppInfo.ID,
            .AppType = Config.AppType,
            .Version = Config.AppVersion,
            .Language = Config.AppLanguage,
            .ActivateType = If(
                IsCommNative,
                CommUtilities.enumAppActivateType.Serial,
                CommUtilities.enumAppActivateType.Online
            ),
            .UpdateVIPStatusInside = IsCommNative
        }
    End Function

    ''' <summary>
    ''' Order and Renew both point to the product's store URL.
    ''' </summary>
    Private Shared Function GetCommUrlInfo() As CommUtilities.CommUrlInfo
        Dim productInfo As CommProduct.CommProductInfo = Config.AppInfo
        Return New CommUtilities.CommUrlInfo With {
            .Home = productInfo.ProductUrl,
            .Order = productInfo.StoreUrl,
            .Renew = productInfo.StoreUrl,
            .Forum = productInfo.ForumUrl,
            .FAQ = productInfo.FAQUrl,
            .Support = productInfo.SupportUrl
        }
    End Function

#End Region

#Region "CommUtilities.Native"

    Private Shared Function GetCommWindowNativeInfo(hwnd As IntPtr) As CommUtilities.Native.CommWindowInfo
        Return New CommUtilities.Native.CommWindowInfo With {
            .Handle = hwnd,
            .Icon = Config.Icon
        }
    End Function

    ''' <summary>
    ''' CommGuid is read from CommInfo.AppInfo, so Init builds this only after CommInfo.Init has
    ''' run.
    ''' </summary>
    Private Shared Function GetCommAppNativeInfo() As CommUtilities.Native.CommAppInfo
        Dim productInfo As CommProduct.CommProductInfo = Config.AppInfo
        Return New CommUtilities.Native.CommAppInfo With {
            .AppID = productInfo.ID,
            .AppType = Config.AppType,
            .AppVersion = Config.AppVersion,
            .Language = Config.AppLanguage,
            .Name = CommProduct.GetProductIdentify(productInfo.ID),
            .LocalizedName = productInfo.Name,
            .CommGuid = CommUtilities.CommInfo.AppInfo.GUID
        }
    End Function

    Private Shared Function GetCommProductNativeInfo() As CommUtilities.Native.CommProductInfo
        Dim productInfo As CommProduct.CommProductInfo = Config.AppInfo
        Return New CommUtilities.Native.CommProductInfo With {
            .HomeUrl = productInfo.HomeUrl,
            .ProductUrl = productInfo.ProductUrl,
            .ForumUrl = productInfo.ForumUrl,
            .FAQUrl = productInfo.FAQUrl,
            .SupportUrl = productInfo.SupportUrl,
            .StoreUrl = productInfo.StoreUrl
        }
    End Function

#End Region

    ''' <summary>
    ''' Set only by Init and never reset, not even by UnInit. Every native call in this class is
    ''' gated on it.
    ''' </summary>
    Private Shared Property IsCommNative() As Boolean = False

    Private Shared Sub InitLimited()
        If IsCommNative Then
            ' Benefit texts come from the native language strings in the order 4, 1, 2, 3. The
            ' language handler runs this again so the texts follow the new language.
            Dim benefits As New List(Of [String])() From { _
                Native.Lang.GetComm("Benefits4"), _
                Native.Lang.GetComm("Benefits1"), _
                Native.Lang.GetComm("Benefits2"), _
                Native.Lang.GetComm("Benefits3")
            }
            Native.Passport.Passport.Instance.InitLimited(benefits)
        End If
    End Sub

    Public Shared Sub Init(hwnd As IntPtr)

        'Comm Sdk init
        IsCommNative = True ' Native window could be opened or closed, while the passport will be still available (not disposed)
        CommInfo.Init(GetCommWindowInfo(hwnd), GetCommAppInfo(), GetCommUrlInfo)
        If IsCommNative Then
            Native.CommNative.Init(GetCommAppNativeInfo, GetCommProductNativeInfo, GetCommWindowNativeInfo(hwnd))
        End If

        ' Handle language changed event
        AddHandler Config.OnLanguageChanged, _
            Sub(lang As String)
                CommUtilities.Lang.CurrentLanguageName = lang
                InitLimited()
                ' Update passport
                If IsCommNative Then
                    Native.CommNative.UpdateAppInfo(GetCommAppNativeInfo)
                    Native.CommNative.UpdateProductInfo(GetCommProductNativeInfo, lang, "")
                End If
                CommInfo.AppInfo = GetCommAppInfo()
                CommInfo.UrlInfo = GetCommUrlInfo()
            End Sub

        If IsCommNative Then

            ' Handle passport events
            AddHandler Native.Passport.Passport.Instance.OnPassportActivatedStatusChanged, _
                Sub(ss, ee)
                    RaiseEvent OnPassportActivatedStatusChanged()
                End Sub

            ' Closing the passport modal window raises the same status event as a real status
            ' change, so subscribers re-check activation after any passport dialog closes.
            AddHandler Native.Passport.Passport.Instance.OnPassportModalWindowClosed, _
                Sub(ss, ee)
                    RaiseEvent OnPassportActivatedStatusChanged()
                End Sub

            AddHandler Native.Passport.Passport.Instance.OnPassportInfoLoaded, _
                Sub()
                    RaiseEvent OnPassportInfoLoaded()
                End Sub

        End If

        Lang.Init("")

        If IsCommNative Then
            ' The native passport UI is initialized against the same window handle given to
            ' CommInfo and the native layer.
            Native.Passport.Passport.UIInit(hwnd)
        End If

        ' Force to update the language
        CommUtilities.Lang.CurrentLanguageName = Config.AppLanguage

        ' Init limited strings
        InitLimited()

    End Sub

    ''' <summary>
    ''' Disposes the native layer without checking IsCommNative, then disposes CommInfo;
    ''' IsCommNative stays True afterwards.
    ''' </summary>
    Public Shared Sub UnInit()
        ' Close native window
        Native.CommNative.Dispose()
        ' Dispose
        CommInfo.Dispose()
    End Sub

    Public Shared ReadOnly Property IsActivated() As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return Native.Passport.Passport.Instance.IsActive
        End Get
    End Property

    Public Shared ReadOnly Property IsActivatedByActivateKey() As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property IsLogged() As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return Native.Passport.Passport.Instance.IsLogin
        End Get
    End Property

    ''' <summary>
    ''' In native mode this is the negation of IsActive, so an activated passport reports not
    ''' expired. Before Init, both IsActivated and IsExpired report False.
    ''' </summary>
    Public Shared ReadOnly Property IsExpired() As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If

            Return Not Native.Passport.Passport.Instance.IsActive
        End Get
    End Property

    Public Shared ReadOnly Property ExpireDate() As String
        Get
            If Not IsCommNative Then
                Return ""
            End If
            Return Native.Passport.Passport.Instance.ExpireDate
        End Get
    End Property

    Public Shared ReadOnly Property ActivatedDate() As String
        Get
            If Not IsCommNative Then
                ' The non-native branch reads the non-native passport's info. The null-conditional
                ' chain yields Nothing when the info or its license_info is missing.
                Dim pAct = Passport.Passport.Instance.GetPassportInfo
                Return pAct?.license_info?.activated_date
            Else
                Return Native.Passport.Passport.Instance.ExpireDate
            End If
        End Get
    End Property

    ''' <summary>
    ''' Before Init these return empty strings without touching the native passport instance.
    ''' </summary>
    Public Shared ReadOnly Property UserEmail() As String
        Get
            Return If(IsCommNative, Native.Passport.Passport.Instance.Email, "")
        End Get
    End Property

    Public Shared ReadOnly Property UserIdentityToken() As String
        Get
            Return If(IsCommNative, Native.Passport.Passport.Instance.UserIdentityToken, "")
        End Get
    End Property

    Public Shared ReadOnly Property ToDictionary As Dictionary(Of String, Object)
        Get
            ' Before Init the result holds only gaid and hardware_id. After Init it also carries
            ' is_logged, native_id, is_trial and is_expired, the last two both from IsExpired and
            ' so always equal. It also carries a nested user dictionary whose id repeats
            ' native_id.
            Dim result As New Dictionary(Of String, Object)
            If IsCommNative Then
                result = New Dictionary(Of String, Object) From {
                    {"is_logged", IsLogged},
                    {"is_trial", IsExpired}, ' For PDF Candy
                    {"is_expired", IsExpired}, ' Recommended key
                    {"native_id", Native.Passport.Passport.Instance.NativeId},
                    {"user", New Dictionary(Of String, Object) From {
                        {"id", Native.Passport.Passport.Instance.NativeId},
                        {"email", UserEmail},
                        {"nickname", Native.Passport.Passport.Instance.NickName},
                        {"token", Native.Passport.Passport.Instance.UserToken},
                        {"identity", UserIdentityToken},
                        {"avatar", Native.Passport.Passport.Instance.AvatarUrl}
                    }}
                }
            Else
                ' Do nothing
            End If
            ' These two keys are written after the branch, so they are present in both cases and
            ' replace nothing from the native block.
            result("gaid") = CommInfo.AppInfo.Wxga
            result("hardware_id") = Utils.GetOSGUID
            Return result
        End Get
    End Property

    Public Shared Sub DisplaySoftIdWindow()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowSoftIdWindow()
        End If
    End Sub

    Public Shared Sub DisplayPurchase()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowInternalPurchaseWindow()
        Else
            ' Fallback before Init: opens the store URL of the product matching Config.AppType. A
            ' missing product or an empty URL leaves nothing to open.
            Dim url As [String] = CommProduct.Find(Config.AppType)?.StoreUrl
            If Not [String].IsNullOrEmpty(url) Then
                Utils.OpenFile(url)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other display methods, this acts only when IsCommNative is False, so after Init
    ''' it does nothing.
    ''' </summary>
    Public Shared Sub DisplayPassportMessage()
        If Not IsCommNative Then
            Passport.Passport.Instance.DisplayPassportMessage()
        End If
    End Sub

    Public Shared Sub DisplayPassportAccountLogin()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowAccountWindow()
        End If
    End Sub

    Public Shared Sub DisplayPassportAccountRegister()
        If IsCommNative Then
            ' Registration is handled by the native activate window.
            Native.Passport.Passport.Instance.ShowActiveWindow()
        End If
    End Sub

    ''' <summary>
    ''' Shows the native limited window, with no owner handle, only when the passport is not
    ''' activated; its benefit texts are those set by InitLimited. Before Init, IsActivated is
    ''' False, yet nothing is shown because the native branch is skipped.
    ''' </summary>
    Public Shared Sub DisplayPassportTrialReminder(Optional Topmost As Boolean = False, Optional AppendDefaultBenefits As Boolean = True)
        If Not IsActivated Then
            If IsCommNative Then
                Native.Passport.Passport.Instance.ShowLimitedWindow(IntPtr.Zero)
            Else
                ' not supported now
            End If
        End If
    End Sub

End Class
