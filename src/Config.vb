' Keeps the converter's application settings in static members. An INI file is read through
' GetAppConf and written through SetAppConf, and it supplies the language, output folder,
' priority, version and window size, with a default filled in for some keys. Registry counters,
' one per server, record how many tasks have run, and a single shared lock guards them. Other
' members build derived values such as the signed user agent, the purchase links and DPI-scaled
' sizes. Writing a language raises OnLanguageChanged for listeners.
Imports System.IO
Imports Zenvitor.CommUtilities
Imports ZenvitorPDFUtils

Public Class Config
    Inherits Zenvitor.CommUtilities.Config
    ''' <summary>
    ''' RunTaskCount and IncRunTaskCount share this lock so that a read-then-write increment cannot
    ''' interleave with another thread in this process.
    ''' </summary>
    Private Shared ReadOnly TaskCountMutex As New Object
    Public Shared Function RunTaskCount(Optional server As Object = "ocr_pdf") As Integer
        SyncLock TaskCountMutex
            Try
                ' The registry value name is "RunTaskCount_" plus the server, so the default gives
                ' "RunTaskCount_ocr_pdf" and a blank server leaves just "RunTaskCount". A missing
                ' or non-numeric value reads as 0.
                Dim value As String = Utils.GetRegistry(CommInfo.AppInfo.Name, "RunTaskCount" & If(String.IsNullOrWhiteSpace(server), "", "_") & server, "")
                Dim count As Integer = 0
                Return If(Integer.TryParse(value, count), count, 0)

            Catch ex As Exception
            End Try


            ' Reached only when reading the registry throws.
            Return 0
        End SyncLock
    End Function

    Public Shared Sub IncRunTaskCount(Optional server As Object = "ocr_pdf")
        SyncLock TaskCountMutex
            Dim regName = "RunTaskCount" & If(String.IsNullOrWhiteSpace(server), "", "_") & server

            Try
                Dim value As String = Utils.GetRegistry(CommInfo.AppInfo.Name, regName, "")
                Dim count As Integer = 0
                ' A missing or unparsable value counts as 0, so the first increment stores 1.
                count = If(Integer.TryParse(value, count), count, 0)
                Utils.WriteRegistry(CommInfo.AppInfo.Name, regName, count + 1)
            Catch ex As Exception
                Try
                    ' If the read or the write fails, the counter is reset to 0, and any failure
                    ' of that reset is ignored.
                    Utils.WriteRegistry(CommInfo.AppInfo.Name, regName, 0)
                Catch
                End Try
            End Try


        End SyncLock
    End Sub

    Public Shared ReadOnly Property ApiEncryptKey As String = "YOUR_API_ENCRYPT_KEY"

    Public Shared Event OnLanguageChanged(lang As String)

    Public Shared ReadOnly Property MinimumSize As Size
        Get
            ' Both dimensions scale with DpiScale, so at 1.5 the minimum grows by half.
            Return New Size(980 * DpiScale, 670 * DpiScale)
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 1.0, which leaves MinimumSize and WindowSize unscaled until it is set.
    ''' </summary>
    Public Shared Property DpiScale As Single = 1.0F

    ''' <summary>
    ''' Application: index file path
    ''' </summary>
    Public Shared ReadOnly Property IndexFile As String
        Get
            Return Path.Combine(Application.StartupPath, "resources", "index.html")
        End Get
    End Property

    Public Shared ReadOnly Property AppID As Object = Zenvitor.CommUtilities.CommProduct.enumProductID.apdf

    Public Shared ReadOnly Property AppInfo As Zenvitor.CommUtilities.CommProduct.CommProductInfo
        Get
            ' Rebuilt on each read from the current language and app type in the INI file.
            Return Zenvitor.CommUtilities.CommProduct.GetProductInfo(CType(AppID, Zenvitor.CommUtilities.CommProduct.enumProductID), AppLanguage, AppType)

        End Get
    End Property

    Public Shared ReadOnly Property UserAgent() As String
        Get
            Dim device_type = "Windows"
            Dim os_version = My.Computer.Info.OSVersion
            Dim app_name = My.Application.Info.ProductName
            Dim app_version = My.Application.Info.Version.ToString
            Dim ts = Utils.GetTimestamp()
            ' The plain part joins name, version, device type, OS version and timestamp with
            ' slashes.
            Dim ua_original = String.Format("{0}/{1}/{2}/{3}/{4}", app_name, app_version, device_type, os_version, ts)
            ' The signature hashes the same fields in a different order plus ApiEncryptKey.
            ' Because the timestamp changes, each read yields a new value.
            Dim sign = Utils.MD5(device_type & os_version & app_name & app_version & ts & ApiEncryptKey, 32)
            Return String.Format("{0}/{1}", ua_original, sign)
        End Get
    End Property
    Public Shared Function GetCouponPurchaseShortUrl() As String
        Return "https://go.vendor.example/7caG7"
    End Function

    Public Shared Function GetPurchaseShortUrl() As String
        Dim at As String = CommInfo.AppInfo.AppType
        Dim result As String = String.Empty
        ' Looked up by the app type from CommInfo; an unknown type falls through to the order link
        ' below.
        Dim dict = New Dictionary(Of String, String) From {
           {"saas", "https://go.vendor.example/aC8a9"},
           {"ads-gg", "https://go.vendor.example/L8p2p"},
           {"ads-lightpdf", "https://go.vendor.example/7uN7f"},
           {"ads-saas", "https://go.vendor.example/dE277"},
           {"ads-360", "https://go.vendor.example/F59cS"},
           {"ads-360-b", "https://go.vendor.example/oNh2v"},
           {"ads-bd", "https://go.vendor.example/Krr3K"},
           {"ads-bd-b", "https://go.vendor.example/nJ9eE"},
           {"ads-sougou", "https://go.vendor.example/2bEc9"},
           {"ads-sougou-b", "https://go.vendor.example/PW5Kw"}
        }

        If (dict.ContainsKey(at)) Then
            result = dict(at)
        End If

        If (String.IsNullOrEmpty(result)) Then
            Dim orderUri = New Uri(CommInfo.UrlInfo.Order)
            ' Only scheme, host and path are kept, so any port, query string or fragment of the
            ' order link is dropped.
            result = String.Format("{0}://{1}{2}", orderUri.Scheme, orderUri.Host, orderUri.AbsolutePath)
        End If

        Return result

    End Function

    ''' <summary>
    ''' AppLogFile
    ''' </summary>
    Public Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(UserAppLogDir, "PDFConverter.log")
        End Get
    End Property

    Public Shared ReadOnly Property OutputFolder As String
        Get
            ' Reading this key through GetAppConf also creates the folder when needed.
            Return GetAppConf("OutputFolder")
        End Get
    End Property

    Public Shared ReadOnly Property AppLanguage As String
        Get
            Return GetAppConf("Language")
        End Get
    End Property

    Public Shared Function GetAppConf(key As String, Optional value As String = "", Optional Section As String = "Main") As String
        ' The caller's value is the default for the INI lookup, and the cases below substitute
        ' their own default only if the result is still empty.
        Dim result As String = Utils.INI.GetINI(Section, key, value, AppConfigFile)

        Select Case key
            Case "Language"
                If (String.IsNullOrEmpty(result)) Then
                    result = "English"
                End If

            Case "OutputFolder"
                If (String.IsNullOrEmpty(result)) Then
                    ' Defaults to a folder named after the product under MyDocuments, and the
                    ' directory is created on every read of this key.
                    result = Path.Combine(MyDocuments, My.Application.Info.ProductName)
                End If
                Utils.CreateDirectory(result, "")
            Case "ConvertPriority"
                If (String.IsNullOrEmpty(result)) Then
                    result = "quality"
                End If

        End Select

        Return result
    End Function

    Public Shared Function SetAppConf(key As String, Optional value As String = "", Optional Section As String = "Main") As Boolean
        ' Mirrors the read default, so an empty output folder is never stored.
        If (key = "OutputFolder" AndAlso String.IsNullOrEmpty(value)) Then
            value = Path.Combine(MyDocuments, My.Application.Info.ProductName)
        End If

        Dim i As Long = Utils.INI.WriteINI(Section, key, value, AppConfigFile)
        ' Listeners hear only non-empty language values, whatever the write returned.
        If (key = "Language" AndAlso (Not String.IsNullOrEmpty(value))) Then
            RaiseEvent OnLanguageChanged(value)
        End If

        ' Success means WriteINI returned non-zero.
        Return (i <> 0)
    End Function

    Public Shared ReadOnly Property AppType As String
        Get
            Return GetAppConf("AppType")
        End Get
    End Property

    Public Shared ReadOnly Property CommonType As String
        Get
            Return GetAppConf("CommonType")
        End Get
    End Property

    Public Shared ReadOnly Property PackageType As String
        Get
            Return GetAppConf("PackageType")
        End Get
    End Property

    Public Shared ReadOnly Property ConvertPriority As enumConvertPriority
        Get
            ' Only the exact text "speed" selects speed; any other or empty value gives quality.
            If (GetAppConf("ConvertPriority") = "speed") Then
                Return enumConvertPriority.speed
            End If
            Return enumConvertPriority.quality
        End Get
    End Property

    Public Shared ReadOnly Property AppVersion As String
        Get
            Dim ver = GetAppConf("Version")
            ' When the INI has no usable version, falls back to the executable's file version with
            ' a "V" prefix.
            If (String.IsNullOrEmpty(ver) OrElse String.IsNullOrEmpty(Utils.GetVer(ver))) Then
                ver = "V" + Utils.GetFileVersion(Application.ExecutablePath)
            End If
            Dim sp = ver.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim v = sp.FirstOrDefault()
            If (Not String.IsNullOrEmpty(v)) Then
                If (v.Contains(".")) Then
                    Dim lastIndex = v.Split(".".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    If (lastIndex.Length > 0) Then
                        ver = String.Join(" ", New String() {String.Join(".", lastIndex.Take(lastIndex.Length - 1))}.Concat(sp.Skip(1)))
                    End If
                End If
            End If

            Return ver
        End Get
    End Property

    ''' <summary>
    ''' App: Window size
    ''' </summary>
    Public Shared Property WindowSize As Size
        Get
            Dim str = GetAppConf("MainWindowSize")
            ' An unparsable value yields Size.Empty, which is returned as is rather than scaled.
            Dim _size As Size = Utils.ParseWindowSize(str, Nothing)
            If (_size <> Size.Empty) Then
                _size = New Size(_size.Width * DpiScale, _size.Height * DpiScale)
            End If

            Return _size
        End Get
        Set(value As Size)
            ' Stored as width x height text, so 1200 by 800 becomes "1200x800".
            SetAppConf("MainWindowSize", String.Format("{0}x{1}", value.Width, value.Height))
        End Set
    End Property

End Class
