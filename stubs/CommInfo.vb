' Stand-in for the vendor's common utilities library (Zenvitor.CommUtilities): the shared
' application, window and address information, and the product catalogue.
Namespace Zenvitor.CommUtilities

    Public Enum enumAppActivateType
        Serial
        Online
    End Enum

    Public Class CommWindowInfo
        Public Property Handle As IntPtr
        Public Property Icon As Icon
    End Class

    Public Class CommAppInfo
        Public Property AppID As CommProduct.enumProductID
        Public Property AppType As String
        Public Property Version As String
        Public Property Language As String
        Public Property ActivateType As enumAppActivateType
        Public Property UpdateVIPStatusInside As Boolean
        Public ReadOnly Property GUID As String = Utils.GetOSGUID()

        Public ReadOnly Property Name As String
            Get
                Return CommProduct.GetProductInfo(AppID, Language, AppType).Name
            End Get
        End Property

        ''' <summary>The short code of Language, a language name.</summary>
        Public ReadOnly Property LanguageCode As String
            Get
                Return If(Native.Lang.Names.FirstOrDefault(Function(pair) pair.Value = Language).Key, "en")
            End Get
        End Property

        Public ReadOnly Property Wxga As String
            Get
                Return GUID
            End Get
        End Property
    End Class

    Public Class CommUrlInfo
        Public Property Home As String
        Public Property Order As String
        Public Property Renew As String
        Public Property Forum As String
        Public Property FAQ As String
        Public Property Support As String
    End Class

    Public NotInheritable Class CommInfo
        Public Shared Property AppInfo As New CommAppInfo()
        Public Shared Property UrlInfo As New CommUrlInfo()

        Public Shared Sub Init(window As CommWindowInfo, app As CommAppInfo, urls As CommUrlInfo)
            AppInfo = app
            UrlInfo = urls
        End Sub

        Public Shared Sub Dispose()
            AppInfo = New CommAppInfo()
            UrlInfo = New CommUrlInfo()
        End Sub
    End Class

    Public NotInheritable Class CommProduct
        Public Enum enumProductID
            PDF
            DormemexPDF
        End Enum

        ''' <summary>The parent's language codes.</summary>
        Public NotInheritable Class LangCode
            Public Const En_Us As String = "10"
            Public Const Chs As String = "20"
            Public Const Cht As String = "21"
            Public Const Jpn As String = "22"
            Public Const Kor As String = "23"
            Public Const French As String = "30"
            Public Const German As String = "31"
            Public Const Italian As String = "32"
            Public Const Spanish As String = "33"
            Public Const Portugal As String = "34"
            Public Const Dutch As String = "35"
            Public Const Ara As String = "40"
            Public Const Czech As String = "41"
            Public Const Denmark As String = "42"
            Public Const Norway As String = "43"
            Public Const Swedish As String = "44"
            Public Const TUR As String = "45"
            Public Const Greek As String = "46"
            Public Const Polish As String = "47"
        End Class

        Public Class CommProductInfo
            Public Property ID As enumProductID
            Public Property Name As String
            Public Property HomeUrl As String
            Public Property ProductUrl As String
            Public Property StoreUrl As String
            Public Property ForumUrl As String
            Public Property FAQUrl As String
            Public Property SupportUrl As String
        End Class

        Public Shared Function GetProductIdentify(id As enumProductID) As String
            Return id.ToString().ToLowerInvariant()
        End Function

        ''' <summary>The product's addresses, built from its id, the language and the app type.</summary>
        Public Shared Function GetProductInfo(id As enumProductID, language As String, appType As String) As CommProductInfo
            Dim home = $"https://www.example.com/{GetProductIdentify(id)}"
            Dim query = $"?lang={language}&apptype={appType}"
            Return New CommProductInfo With {
                .ID = id,
                .Name = id.ToString(),
                .HomeUrl = "https://www.example.com/" & query,
                .ProductUrl = home & query,
                .StoreUrl = home & "/store" & query,
                .ForumUrl = home & "/forum" & query,
                .FAQUrl = home & "/faq" & query,
                .SupportUrl = home & "/support" & query
            }
        End Function

        ''' <summary>Nothing when no product has that name.</summary>
        Public Shared Function Find(name As String) As CommProductInfo
            For Each id As enumProductID In [Enum].GetValues(GetType(enumProductID))
                If String.Equals(GetProductIdentify(id), name, StringComparison.OrdinalIgnoreCase) Then Return GetProductInfo(id, Lang.CurrentLanguageName, name)
            Next
            Return Nothing
        End Function
    End Class
End Namespace
