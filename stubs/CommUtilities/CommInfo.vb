' Stand-in for the maker's common library (Zenvitor.CommUtilities): the program's identity, its
' product table and its texts, as the program hands them in.
Imports System.Windows.Forms

Namespace Zenvitor.CommUtilities

    Public Enum enumAppActivateType
        passport = 0
        pak = 1
    End Enum

    ''' <summary>
    ''' The running program, as PassportHelper describes it; the rest is looked up from the
    ''' product table and the language.
    ''' </summary>
    Public Class CommAppInfo
        Public Property AppID As CommProduct.enumProductID
        Public Property AppType As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property Language As String = String.Empty
        Public Property ActivateType As enumAppActivateType
        Public Property UpdateVIPStatusInside As Boolean

        Public ReadOnly Property Name As String
            Get
                Return CommProduct.GetProductInfo(AppID, Language, AppType).Name
            End Get
        End Property

        Public ReadOnly Property Brand As String
            Get
                Return Application.CompanyName
            End Get
        End Property

        ''' <summary>
        ''' Two-letter code of the language's English name ("English" gives "en").
        ''' </summary>
        Public ReadOnly Property LanguageCode As String
            Get
                Dim culture = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.NeutralCultures).FirstOrDefault(Function(c) c.EnglishName = Language)
                Return If(culture?.TwoLetterISOLanguageName, "en")
            End Get
        End Property

        ''' <summary>
        ''' This installation's id: the product's identity on this machine.
        ''' </summary>
        Public ReadOnly Property GUID As String
            Get
                Return Utils.MD5(CommProduct.GetProductIdentify(AppID) & Utils.GetOSGUID(), 32)
            End Get
        End Property

        Public Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"id", AppID}, {"name", Name}, {"version", Version}, {"language", Language},
                {"language_code", LanguageCode}, {"app_type", AppType}, {"brand", Brand}, {"guid", GUID},
                {"copyright", $"Copyright © 2015-2018 {Brand}"}
            }
        End Function
    End Class

    Public Class CommUrlInfo
        Public Property Home As String
        Public Property Order As String
        Public Property Renew As String
        Public Property Forum As String
        Public Property FAQ As String
        Public Property Support As String

        Public Function ToDictionary(skipEmpty As Boolean) As Dictionary(Of String, Object)
            Dim dict As New Dictionary(Of String, Object) From {
                {"home", Home}, {"order", Order}, {"renew", Renew}, {"forum", Forum}, {"faq", FAQ}, {"support", Support}
            }
            Return dict.Where(Function(pair) Not skipEmpty OrElse Not String.IsNullOrEmpty(pair.Value)).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)
        End Function
    End Class

    Public Class CommWindowInfo
        Public Property Handle As IntPtr
        Public Property Icon As Drawing.Icon
    End Class

    ''' <summary>
    ''' What the program told about itself at Init; AppInfo and UrlInfo are replaced on a
    ''' language change.
    ''' </summary>
    Public Class CommInfo
        Public Shared Property WindowInfo As CommWindowInfo
        Public Shared Property AppInfo As CommAppInfo
        Public Shared Property UrlInfo As CommUrlInfo

        Public Shared Sub Init(window As CommWindowInfo, app As CommAppInfo, url As CommUrlInfo)
            WindowInfo = window
            AppInfo = app
            UrlInfo = url
        End Sub

        Public Shared Sub Dispose()
            WindowInfo = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The maker's product table; this program is its one entry.
    ''' </summary>
    Public Class CommProduct
        Public Enum enumProductID
            apdf = 1
        End Enum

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

        Public Shared Function GetProductInfo(id As enumProductID, language As String, appType As String) As CommProductInfo
            Const home As String = "https://www.example.com/"
            Return New CommProductInfo With {
                .ID = id, .Name = "PDF Converter", .HomeUrl = home, .ProductUrl = home & "pdf-converter",
                .StoreUrl = home & "store", .ForumUrl = home & "forum", .FAQUrl = home & "faq", .SupportUrl = home & "support"
            }
        End Function

        Public Shared Function GetProductIdentify(id As enumProductID) As String
            Return id.ToString()
        End Function
    End Class

    ''' <summary>
    ''' The program's texts. Only English is at hand: its texts for the account limits; any other
    ''' key reads as itself.
    ''' </summary>
    Public Class Lang
        Private Shared ReadOnly m_english As New Dictionary(Of String, String) From {
            {"LimitsPdf1", "Without an activated account, Compress PDF takes files of up to 1 MB."},
            {"TrialLimits3", "Protect PDF and Unlock PDF need an activated account."},
            {"LimitsPdf2", "All other conversions work as they are."},
            {"LimitsPdf3", "Sign in & activate to lift these limits."}
        }

        Public Shared Property CurrentLanguageName As String = "English"

        Public Shared Sub Init(folder As String, reload As Boolean, owner As Object, defaultLanguage As String, languages As Object)
        End Sub

        Public Shared Function [Get](key As String, Optional escape As Boolean = False, Optional fallback As Boolean = True) As String
            Dim text As String = Nothing
            Return If(m_english.TryGetValue(key, text) OrElse Not fallback, text, key)
        End Function
    End Class

End Namespace
