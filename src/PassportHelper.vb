' Feeds the application's configuration into two account and licensing layers, a managed one
' (CommInfo) and a native one (Native.CommNative and Native.Passport), and exposes the resulting
' account state to the rest of the program. Init must run first with a window handle. It sets the
' native flag, initializes both layers and the language, loads the trial-limit text, and wires
' language-change and passport events. UnInit disposes both layers. Until Init runs, the status
' properties return False or empty values, and every Display method except DisplayPassportMessage
' does nothing. Native passport events are re-raised as the single shared OnPassportEvent, with a
' type name and string data.
Imports Zenvitor.CommUtilities
Imports System.Collections.Generic

Public Class PassportHelper
    ''' <summary>
    ''' Set to True only in Init and never reset, so after Init every branch guarded by this flag
    ''' runs.
    ''' </summary>
    Private Shared Property IsCommNative As Boolean = False

    Private Shared Function GetCommWindowInfo(ByVal hwnd As IntPtr) As CommWindowInfo
        Return New CommWindowInfo() With {
            .Handle = hwnd,
            .Icon = My.Resources.velredex
        }
    End Function
    ''' <summary>
    ''' ActivateType and UpdateVIPStatusInside depend on the flag, so the result differs before and
    ''' after Init. Init sets the flag before the first call here, and the language handler rebuilds
    ''' this object.
    ''' </summary>
    Private Shared Function GetCommAppInfo() As CommAppInfo
        Return New CommAppInfo() With {
            .AppID = Config.AppInfo.ID,
            .AppType = Config.AppType,
            .Version = Config.AppVersion,
            .Language = Config.AppLanguage,
        .ActivateType = If(IsCommNative, enumAppActivateType.pak, enumAppActivateType.passport),
        .UpdateVIPStatusInside = IsCommNative
    }
    End Function
    ''' <summary>
    ''' Order and Renew both point at the store url.
    ''' </summary>
    Private Shared Function GetCommUrlInfo() As CommUrlInfo
        Dim info = Config.AppInfo
        Return New CommUrlInfo() With {
            .Home = info.ProductUrl,
            .Order = info.StoreUrl,
            .Renew = info.StoreUrl,
            .Forum = info.ForumUrl,
            .FAQ = info.FAQUrl,
            .Support = info.SupportUrl
        }
    End Function
    Private Shared Function GetCommWindowNativeInfo(ByVal hwnd As IntPtr) As Native.CommWindowInfo
        Return New Native.CommWindowInfo() With {
            .Handle = hwnd,
            .Icon = My.Resources.velredex
        }
    End Function
    ''' <summary>
    ''' CommGuid is read from the managed layer's app info, so CommInfo.Init must have run before
    ''' this is built; Init keeps that order. Name is derived from the product id, while
    ''' LocalizedName is the configured display name.
    ''' </summary>
    Private Shared Function GetCommAppNativeInfo() As Native.CommAppInfo
        Dim info = Config.AppInfo
        Return New Native.CommAppInfo() With {
            .AppID = info.ID,
            .AppType = Config.AppType,
            .AppVersion = Config.AppVersion,
            .Language = Config.AppLanguage,
            .Name = CommProduct.GetProductIdentify(info.ID),
            .LocalizedName = info.Name,
            .CommGuid = CommInfo.AppInfo.GUID
        }
    End Function
    Private Shared Function GetCommProductNativeInfo() As Native.CommProductInfo
        Dim info = Config.AppInfo
        Return New Native.CommProductInfo() With {
            .HomeUrl = info.HomeUrl,
            .ProductUrl = info.ProductUrl,
            .ForumUrl = info.ForumUrl,
            .FAQUrl = info.FAQUrl,
            .SupportUrl = info.SupportUrl,
            .StoreUrl = info.StoreUrl
        }

    End Function

    ''' <summary>
    ''' Builds four localized, trimmed lines for the native trial-limit window. The last line
    ''' doubles every "&amp;" so it shows literally rather than being read as a mnemonic marker. The
    ''' method runs at Init and again on each language change, so the text follows the current
    ''' language.
    ''' </summary>
    Private Shared Sub InitLimited()
        If IsCommNative Then
            Dim trialMessage As List(Of String) = New List(Of String)
            trialMessage.Add(Zenvitor.CommUtilities.Lang.Get("LimitsPdf1", False, True).Trim)
            trialMessage.Add(Zenvitor.CommUtilities.Lang.Get("TrialLimits3", False, True).Trim)
            trialMessage.Add(Zenvitor.CommUtilities.Lang.Get("LimitsPdf2", False, True).Trim)
            trialMessage.Add(Zenvitor.CommUtilities.Lang.Get("LimitsPdf3", False, True).Trim().Replace("&", "&&"))
            Native.Passport.Passport.Instance.InitLimited(trialMessage)
        End If
    End Sub

    Public Shared Sub Init(ByVal hwnd As IntPtr)
        IsCommNative = True
        ' The managed layer is initialized before the native one because GetCommAppNativeInfo
        ' reads CommInfo.AppInfo.GUID.
        Zenvitor.CommUtilities.CommInfo.Init(GetCommWindowInfo(hwnd), GetCommAppInfo(), GetCommUrlInfo())
        If IsCommNative Then
            Native.CommNative.Init(GetCommAppNativeInfo(), GetCommProductNativeInfo(), GetCommWindowNativeInfo(hwnd), Nothing)
        End If

        ' The current language is assigned only after Lang.Init, so the localized strings fetched
        ' in InitLimited come from the configured language.
        Lang.Init("", False, Nothing, "", Nothing)

        Zenvitor.CommUtilities.Lang.CurrentLanguageName = Config.AppLanguage
        If IsCommNative Then
            ' The native passport UI needs the window handle, so it is set up before InitLimited
            ' pushes the trial text into the passport instance.
            Native.Passport.Passport.UIInit(hwnd, False)
        End If
        InitLimited()
        ' On a language change, this handler switches the language first and then rebuilds the
        ' limit text and the app and product info for both layers. That ordering means the rebuilt
        ' info picks up the new language.
        AddHandler Config.OnLanguageChanged, Sub(ByVal languageName As String)
                                                Lang.CurrentLanguageName = languageName
                                                InitLimited()
                                                If IsCommNative Then
                                                    Native.CommNative.UpdateAppInfo(GetCommAppNativeInfo())
                                                    Native.CommNative.UpdateProductInfo(GetCommProductNativeInfo(), languageName, "")
                                                End If

                                                ' The managed layer is refreshed by replacing its
                                                ' whole app and url objects, not by editing fields.
                                                CommInfo.AppInfo = GetCommAppInfo()
                                                CommInfo.UrlInfo = GetCommUrlInfo()
                                            End Sub

        If IsCommNative Then
            ' Each native passport event becomes OnPassportEvent with a fixed type name. Only
            ' AccountWillExpire carries data, its integer turned into a string, so 3 becomes "3".
            AddHandler Native.Passport.Passport.Instance.OnPassportActivatedStatusChanged, Sub(data1 As Native.Passport.Passport, data2 As EventArgs)
                                                                                               RaiseEvent OnPassportEvent("ActivatedStatusChanged", "")
                                                                                           End Sub
            AddHandler Native.Passport.Passport.Instance.OnPassportLoginedStatusChanged, Sub(data1 As Native.Passport.Passport, data2 As EventArgs)
                                                                                             RaiseEvent OnPassportEvent("LoginedStatusChanged", "")
                                                                                         End Sub
            AddHandler Native.Passport.Passport.Instance.OnPassportModalWindowClosed, Sub(data1 As Native.Passport.Passport, data2 As EventArgs)
                                                                                          RaiseEvent OnPassportEvent("ModalWindowClosed", "")
                                                                                      End Sub
            AddHandler Native.Passport.Passport.Instance.OnPassportInfoLoaded, Sub()
                                                                                   RaiseEvent OnPassportEvent("InfoLoaded", "")
                                                                               End Sub
            AddHandler Native.Passport.Passport.Instance.OnPassportAccountWillExpire, Sub(data1 As Native.Passport.Passport, data2 As Integer)
                                                                                          RaiseEvent OnPassportEvent("AccountWillExpire", CStr(data2))
                                                                                      End Sub
        End If
    End Sub

    ''' <summary>
    ''' Disposal runs in the reverse order of Init: native first, then managed.
    ''' </summary>
    Public Shared Sub UnInit()
        Native.CommNative.Dispose()
        CommInfo.Dispose()
    End Sub

    Public Shared ReadOnly Property IsActivated As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return Native.Passport.Passport.Instance.IsActive
        End Get
    End Property

    Public Shared ReadOnly Property IsLogged As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return Native.Passport.Passport.Instance.IsLogin
        End Get
    End Property

    ''' <summary>
    ''' Defined as the negation of IsActive. Before Init both this and IsActivated are False, while
    ''' after Init exactly one of them is True.
    ''' </summary>
    Public Shared ReadOnly Property IsExpired As Boolean
        Get
            If Not IsCommNative Then
                Return False
            End If
            Return Not Native.Passport.Passport.Instance.IsActive
        End Get
    End Property

    Public Shared ReadOnly Property UserEmail As String
        Get
            Return If(IsCommNative, Native.Passport.Passport.Instance.Email, String.Empty)
        End Get
    End Property
    Public Shared ReadOnly Property UserIdentityToken As String
        Get
            Return If(IsCommNative, Native.Passport.Passport.Instance.UserIdentityToken, False)
        End Get
    End Property

    ''' <summary>
    ''' A new dictionary is built on every read. Before Init, only the two task counters and the
    ''' hardware id are present. After Init the account keys are added as well: "is_trial" and
    ''' "is_expired" both come from IsExpired, and "native_id" and the nested "id" hold the same
    ''' value.
    ''' </summary>
    Public Shared ReadOnly Property ToDictionary() As Dictionary(Of String, Object)
        Get
            Dim userInfo As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            If IsCommNative Then
                userInfo = New Dictionary(Of String, Object) From {
                    {"is_logged", IsLogged},
                    {"is_trial", IsExpired},
                    {"is_expired", IsExpired},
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
                ' These keys are added outside the initializer but are still set only on the
                ' native path.
                userInfo("remain_days") = Native.Passport.Passport.Instance.RemainDays
                userInfo("expire_date") = Native.Passport.Passport.Instance.ExpireDate
            End If
            ' These three entries are written in both cases, so callers can rely on them even
            ' before Init.
            userInfo("run_task_count_ocr_pdf") = Config.RunTaskCount("ocr_pdf")
            userInfo("run_task_count_ocr_txt") = Config.RunTaskCount("ocr_txt")
            userInfo("hardware_id") = Utils.GetOSGUID()
            Return userInfo
        End Get
    End Property

    Public Shared Sub DisplayInternalPurchase()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(0, "", "")
        End If
    End Sub
    Public Shared Sub DisplayPassportMessage()
        If Not IsCommNative Then
            ' This branch runs only while the native flag is False, which means before Init; it
            ' goes to the managed passport instance.
            Zenvitor.CommUtilities.Passport.Passport.Instance.DisplayPassportMessage()
        End If
    End Sub
    Public Shared Sub DisplayPassportAccountLogin()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowAccountWindow(False)
        End If
    End Sub
    Public Shared Sub DisplayPassportAccountRegister()
        If IsCommNative Then
            Native.Passport.Passport.Instance.ShowActiveWindow()
        End If
    End Sub
    Public Shared Sub DisplayPassportTrialReminder(Optional Topmost As Boolean = False, Optional AppendDefaultBenefits As Boolean = True)
        If IsCommNative Then
            ' The first argument evaluates to False because IntPtr.Zero converts to 0. The Topmost
            ' and AppendDefaultBenefits parameters are not passed on.
            Native.Passport.Passport.Instance.ShowLimitedWindow(CInt(IntPtr.Zero) <> 0, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Shared, so handlers receive events from every source without needing an instance; the type
    ''' names are those used in Init.
    ''' </summary>
    Public Shared Event OnPassportEvent([type] As String, data As String)

End Class
