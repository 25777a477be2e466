' Plain stand-ins for services of the maker's common library that can't be had here: the
' account/sign-in service (never logged in, never activated: the licence always refuses), the
' licence check, ads, the feedback and update servers, and user32. They let the program run; none
' of them passes a licence check.
Imports System.IO
Imports System.Windows.Forms

Namespace Zenvitor.CommUtilities

    ''' <summary>
    ''' Stand-in for user32: there is no Windows API here. SendMessage with WM_NCLBUTTONDOWN and
    ''' HTCAPTION does the system's move: the window follows the pointer (read from the X server
    ''' with libX11) on a timer of the UI thread until the left button is up; the rest do nothing.
    ''' </summary>
    Public Class Win32
        Private Const WM_NCLBUTTONDOWN As Integer = &HA1
        Private Const HTCAPTION As Integer = 2
        Private Const Button1Mask As UInteger = &H100
        Private Shared m_display As IntPtr = IntPtr.Zero

        <Runtime.InteropServices.DllImport("libX11.so.6")>
        Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function

        <Runtime.InteropServices.DllImport("libX11.so.6")>
        Private Shared Function XDefaultRootWindow(display As IntPtr) As IntPtr
        End Function

        <Runtime.InteropServices.DllImport("libX11.so.6")>
        Private Shared Function XQueryPointer(display As IntPtr, window As IntPtr, ByRef root As IntPtr, ByRef child As IntPtr, ByRef rootX As Integer, ByRef rootY As Integer, ByRef winX As Integer, ByRef winY As Integer, ByRef mask As UInteger) As Boolean
        End Function

        Public Shared Function ReleaseCapture() As Boolean
            Return False
        End Function

        Public Shared Function SendMessage(hwnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As Integer
            If msg <> WM_NCLBUTTONDOWN OrElse wParam <> HTCAPTION Then Return 0
            Dim window = Control.FromHandle(hwnd)?.TopLevelControl
            Dim grabbed As Drawing.Point, held As Boolean
            If window Is Nothing OrElse Not QueryPointer(grabbed, held) OrElse Not held Then Return 0
            Dim offset = New Drawing.Size(grabbed.X - window.Left, grabbed.Y - window.Top)
            Dim timer As New Timer With {.Interval = 15}
            AddHandler timer.Tick, Sub()
                                       Dim pointer As Drawing.Point
                                       If QueryPointer(pointer, held) Then window.Location = pointer - offset
                                       If Not held Then timer.Dispose()
                                   End Sub
            timer.Start()
            Return 0
        End Function

        ''' <summary>
        ''' The pointer's place on the screen and whether the left button is down, from the X server.
        ''' </summary>
        Private Shared Function QueryPointer(ByRef position As Drawing.Point, ByRef leftDown As Boolean) As Boolean
            leftDown = False
            Try
                If m_display = IntPtr.Zero Then m_display = XOpenDisplay(IntPtr.Zero)
                Dim root, child As IntPtr, x, y, winX, winY As Integer, mask As UInteger
                If m_display = IntPtr.Zero OrElse Not XQueryPointer(m_display, XDefaultRootWindow(m_display), root, child, x, y, winX, winY, mask) Then Return False
                position = New Drawing.Point(x, y)
                leftDown = (mask And Button1Mask) <> 0
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    Namespace Passport
        ''' <summary>
        ''' Stand-in for the common account service: it only says that it is not available here.
        ''' </summary>
        Public Class Passport
            Public Shared ReadOnly Property Instance As New Passport

            Public Sub DisplayPassportMessage()
                Native.Passport.Passport.ShowNotice("Account messages", Nothing)
            End Sub
        End Class
    End Namespace

    Namespace Native
        Public Class CommWindowInfo
            Public Property Handle As IntPtr
            Public Property Icon As Drawing.Icon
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

        ''' <summary>
        ''' Stand-in for the native account layer: it keeps what the program hands in.
        ''' </summary>
        Public Class CommNative
            Public Shared Property AppInfo As CommAppInfo
            Public Shared Property ProductInfo As CommProductInfo
            Public Shared Property WindowInfo As CommWindowInfo

            Public Shared Sub Init(app As CommAppInfo, product As CommProductInfo, window As CommWindowInfo, options As Object)
                AppInfo = app
                ProductInfo = product
                WindowInfo = window
            End Sub

            Public Shared Sub UpdateAppInfo(app As CommAppInfo)
                AppInfo = app
            End Sub

            Public Shared Sub UpdateProductInfo(product As CommProductInfo, language As String, appType As String)
                ProductInfo = product
            End Sub

            Public Shared Sub Dispose()
                WindowInfo = Nothing
            End Sub
        End Class

        Namespace Passport
            ''' <summary>
            ''' Stand-in for the account/sign-in service: never logged in, never activated. Its
            ''' windows are small non-modal forms saying the service is not available here; closing
            ''' one raises OnPassportModalWindowClosed.
            ''' </summary>
            Public Class Passport
                Public Shared ReadOnly Property Instance As New Passport
                Private m_limits As New List(Of String)

                Public Event OnPassportActivatedStatusChanged(sender As Passport, e As EventArgs)
                Public Event OnPassportLoginedStatusChanged(sender As Passport, e As EventArgs)
                Public Event OnPassportModalWindowClosed(sender As Passport, e As EventArgs)
                Public Event OnPassportInfoLoaded(sender As Passport, e As EventArgs)
                Public Event OnPassportAccountWillExpire(sender As Passport, days As Integer)

                Public ReadOnly Property IsActive As Boolean = False
                Public ReadOnly Property IsLogin As Boolean = False
                Public ReadOnly Property Email As String = String.Empty
                Public ReadOnly Property UserIdentityToken As String = String.Empty
                Public ReadOnly Property UserToken As String = String.Empty
                Public ReadOnly Property NativeId As String = String.Empty
                Public ReadOnly Property NickName As String = String.Empty
                Public ReadOnly Property AvatarUrl As String = String.Empty
                Public ReadOnly Property RemainDays As Integer = 0
                Public ReadOnly Property ExpireDate As String = String.Empty

                Public Shared Sub UIInit(hwnd As IntPtr, topmost As Boolean)
                End Sub

                Public Sub InitLimited(messages As List(Of String))
                    m_limits = messages
                End Sub

                Public Sub ShowInternalPurchaseWindow(productId As Integer, coupon As String, source As String)
                    ShowNotice("Purchase", Nothing)
                End Sub

                Public Sub ShowAccountWindow(register As Boolean)
                    ShowNotice("Sign in", Nothing)
                End Sub

                Public Sub ShowActiveWindow()
                    ShowNotice("Activate", Nothing)
                End Sub

                Public Sub ShowLimitedWindow(topmost As Boolean, benefits As Object)
                    ShowNotice("Limits", m_limits)
                End Sub

                ''' <summary>
                ''' Shows a small non-modal window saying the account service is not available
                ''' here, with the given lines below.
                ''' </summary>
                Friend Shared Function ShowNotice(title As String, lines As IEnumerable(Of String)) As Form
                    Dim text = String.Join(Environment.NewLine, {"The account service is not available here."}.Concat(If(lines, {})))
                    Dim form As New Form With {.Text = title, .Size = New Drawing.Size(420, 200), .StartPosition = FormStartPosition.CenterScreen}
                    form.Controls.Add(New Label With {.Text = text, .Dock = DockStyle.Fill, .Padding = New Padding(12)})
                    AddHandler form.FormClosed, Sub() Instance.RaiseClosed()
                    form.Show()
                    Return form
                End Function

                Private Sub RaiseClosed()
                    RaiseEvent OnPassportModalWindowClosed(Me, EventArgs.Empty)
                End Sub
            End Class
        End Namespace

        Namespace Unlimited
            ''' <summary>
            ''' Stand-in for the licence check: it always refuses.
            ''' </summary>
            Public Class NativeUnlimited
                Public Shared ReadOnly Property LaunchedByUnlimited As Boolean = False

                Public Shared Function AuthorizeCheck(silent As Boolean, options As Object) As Boolean
                    Return False
                End Function
            End Class
        End Namespace

        ''' <summary>
        ''' Stand-in for the ad service: it does nothing.
        ''' </summary>
        Public Class AdvertisementService
            Public Shared Sub RunActiveExeAsync()
            End Sub
        End Class

        ''' <summary>
        ''' Stand-in for the feedback server: a submission is a new folder under the user's app data
        ''' holding the contact email and copies of the collected files.
        ''' </summary>
        Public Class Feedback
            Private Shared ReadOnly m_files As New List(Of String)

            Public Shared Sub AddLogFile(file As String, copy As Boolean)
                m_files.Add(file)
            End Sub

            ''' <summary>
            ''' Returns the folder written.
            ''' </summary>
            Public Shared Function SubmitFeedback() As String
                Dim folder = Path.Combine(Config.UserAppDataPath, "Feedback", DateTime.Now.ToString("yyyyMMdd-HHmmss-fff"))
                Directory.CreateDirectory(folder)
                IO.File.WriteAllText(Path.Combine(folder, "contact.txt"), Zenvitor.CommUtilities.Feedback.ContactEmail)
                For Each file In m_files
                    Try
                        IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), True)
                    Catch ex As Exception
                    End Try
                Next
                m_files.Clear()
                Return folder
            End Function
        End Class

        ''' <summary>
        ''' Stand-in for the update server: says that none is reachable and which version runs.
        ''' </summary>
        Public Class Updater
            Public Shared Sub Check()
                Dim form As New Form With {.Text = "Check for updates", .Size = New Drawing.Size(420, 160), .StartPosition = FormStartPosition.CenterScreen}
                form.Controls.Add(New Label With {.Text = $"No update service is reachable here.{Environment.NewLine}Running version {CommInfo.AppInfo?.Version}.", .Dock = DockStyle.Fill, .Padding = New Padding(12)})
                form.Show()
            End Sub
        End Class
    End Namespace

End Namespace
