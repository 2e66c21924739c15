' Stand-in for the vendor's native layer (Zenvitor.CommUtilities.Native): strings, the native
' window host, the sign-in and licence service (plain: nobody is signed in, nothing is activated)
' and the licence check (always refuses).
Namespace Zenvitor.CommUtilities.Native

    Public NotInheritable Class Lang
        ''' <summary>Short code to language name.</summary>
        Friend Shared ReadOnly Names As New Dictionary(Of String, String) From {
            {"en", "English"}, {"fr", "French"}, {"de", "German"}, {"it", "Italian"}, {"es", "Spanish"},
            {"pt", "Portuguese"}, {"nl", "Dutch"}, {"zh", "ChineseSimplified"}, {"tw", "ChineseTraditional"},
            {"ja", "Japanese"}, {"ar", "Arabic"}, {"cz", "Czech"}, {"dk", "Danish"}, {"no", "Norwegian"},
            {"se", "Swedish"}, {"tr", "Turkish"}, {"gr", "Greek"}, {"pl", "Polish"}, {"ko", "Korean"}}

        Private Shared ReadOnly Comm As New Dictionary(Of String, String) From {
            {"Progress", "Progress"}, {"Cancel", "Cancel"}, {"OK", "OK"}, {"SubmitFailed", "Submit failed"},
            {"Benefits1", "Convert without limits"}, {"Benefits2", "No watermark"},
            {"Benefits3", "Batch conversion"}, {"Benefits4", "All features unlocked"}}

        Public Shared Function GetComm(key As String) As String
            Dim text As String = Nothing
            Return If(Comm.TryGetValue(key, text), text, key)
        End Function

        Public Shared Function GetLangName(shortCode As String) As String
            Dim name As String = Nothing
            Return If(Names.TryGetValue(shortCode, name), name, "English")
        End Function
    End Class

    Public Class CommWindowInfo
        Inherits CommUtilities.CommWindowInfo
    End Class

    Public Class CommAppInfo
        Public Property AppID As CommProduct.enumProductID
        Public Property AppType As String
        Public Property AppVersion As String
        Public Property Language As String
        Public Property Name As String
        Public Property LocalizedName As String
        Public Property CommGuid As String
    End Class

    Public Class CommProductInfo
        Public Property HomeUrl As String
        Public Property ProductUrl As String
        Public Property ForumUrl As String
        Public Property FAQUrl As String
        Public Property SupportUrl As String
        Public Property StoreUrl As String
    End Class

    ''' <summary>Plain: the native window host; logs what it is given.</summary>
    Public NotInheritable Class CommNative
        Public Shared Sub Init(app As CommAppInfo, product As CommProductInfo, window As CommWindowInfo)
            Logger.Log.i($"CommNative.Init: {app.Name} {app.AppVersion} {app.Language} {product.StoreUrl}")
        End Sub

        Public Shared Sub UpdateAppInfo(app As CommAppInfo)
            Logger.Log.i($"CommNative.UpdateAppInfo: {app.Language}")
        End Sub

        Public Shared Sub UpdateProductInfo(product As CommProductInfo, language As String, extra As String)
            Logger.Log.i($"CommNative.UpdateProductInfo: {language} {product.StoreUrl}")
        End Sub

        Public Shared Sub Dispose()
            Logger.Log.i("CommNative.Dispose")
        End Sub
    End Class

    Namespace Passport
        ''' <summary>
        ''' Plain: the sign-in and licence service. Nobody is signed in and nothing is activated; each
        ''' window is logged and, like a modal window that closes, raises OnPassportModalWindowClosed.
        ''' </summary>
        Public Class Passport
            Public Shared ReadOnly Property Instance As New Passport()
            Public Event OnPassportActivatedStatusChanged As EventHandler
            Public Event OnPassportModalWindowClosed As EventHandler
            Public Event OnPassportInfoLoaded As EventHandler

            Public ReadOnly Property IsActive As Boolean = False
            Public ReadOnly Property IsLogin As Boolean = False
            Public ReadOnly Property Email As String = ""
            Public ReadOnly Property ExpireDate As String = ""
            Public ReadOnly Property UserIdentityToken As String = ""
            Public ReadOnly Property UserToken As String = ""
            Public ReadOnly Property NativeId As String = ""
            Public ReadOnly Property NickName As String = ""
            Public ReadOnly Property AvatarUrl As String = ""

            ''' <summary>The account info loads once the message loop runs.</summary>
            Public Shared Sub UIInit(hwnd As IntPtr)
                AddHandler Application.Idle, AddressOf Instance.InfoLoaded
            End Sub

            Private Sub InfoLoaded(sender As Object, e As EventArgs)
                RemoveHandler Application.Idle, AddressOf InfoLoaded
                RaiseEvent OnPassportInfoLoaded(Me, EventArgs.Empty)
            End Sub

            Public Sub InitLimited(benefits As List(Of String))
                Logger.Log.i($"Passport.InitLimited: {String.Join("; ", benefits)}")
            End Sub

            Private Sub ShowWindow(name As String)
                Logger.Log.i($"Passport: {name} window shown")
                RaiseEvent OnPassportModalWindowClosed(Me, EventArgs.Empty)
            End Sub

            Public Sub ShowAccountWindow()
                ShowWindow("account")
            End Sub

            Public Sub ShowActiveWindow()
                ShowWindow("activation")
            End Sub

            Public Sub ShowSoftIdWindow()
                ShowWindow("soft id")
            End Sub

            Public Sub ShowInternalPurchaseWindow()
                ShowWindow("purchase")
            End Sub

            Public Sub ShowLimitedWindow(owner As IntPtr)
                ShowWindow("trial reminder")
            End Sub
        End Class
    End Namespace

    Namespace Unlimited
        Public NotInheritable Class NativeUnlimited
            ''' <summary>The licence server: it always refuses.</summary>
            Public Shared Function AuthorizeCheck(online As Boolean, args As String()) As Boolean
                Logger.Log.w("AuthorizeCheck: refused")
                Return False
            End Function
        End Class
    End Namespace
End Namespace

' Stand-in for the vendor's account layer (Zenvitor.Passport), plain: nobody is signed in.
Namespace Zenvitor.Passport

    Public Class LicenseInfo
        Public Property activated_date As String
    End Class

    Public Class PassportInfo
        Public Property license_info As LicenseInfo
    End Class

    Public Class Passport
        Public Shared ReadOnly Property Instance As New Passport()

        Public Function GetPassportInfo() As PassportInfo
            Return Nothing
        End Function

        Public Sub DisplayPassportMessage()
            CommUtilities.Logger.Log.i("Passport: message shown")
        End Sub
    End Class
End Namespace
