Imports Zenvitor.CommUtilities

Imports ZenvitorPDFUtils

Public Class frmMain
    ''' <summary>
    ''' Chromium control that hosts the page at Config.IndexFile. It is created once in the
    ''' constructor, filled into the form, and closed and disposed in OnClosing.
    ''' </summary>
    Private ReadOnly m_browser As CefSharp.WinForms.ChromiumWebBrowser = Nothing
    ''' <summary>
    ''' Bridge object that page scripts reach as "AppObject". Page calls come back through
    ''' InvokeAppCallback. ParseFiles and the passport event handler use its invokeJs to push data
    ''' the other way, into the page.
    ''' </summary>
    Private ReadOnly m_appobject As CEF.AppObject = Nothing

    ''' <summary>
    ''' Sets up Chromium once per process: the IsInitialized guard returns early on any later call.
    ''' Any failure is logged and swallowed, so the constructor still goes on to create the browser.
    ''' </summary>
    Private Shared Sub InitializeCefSettings()
        Try
            If CefSharp.Cef.IsInitialized Then
                Return
            End If

            Dim settings = New CefSharp.CefSettings()
            settings.CefCommandLineArgs.Add("--disable-web-security", "1")
            settings.CefCommandLineArgs.Add("--enable-media-stream", "1")
            settings.CefCommandLineArgs.Add("--allow-file-access-from-files", "1")
            ' Passes a V8 flag through to the page's JavaScript engine, raising its old-generation
            ' heap limit to 2000 MB.
            settings.CefCommandLineArgs.Add("--js-flags", "--max_old_space_size=2000")
            settings.CefCommandLineArgs.Add("--no-proxy-server", "1")
            ' With this set, Chromium runs its own message loop on separate threads. This is why
            ' form and dialog work triggered from the page is marshalled with Invoke or
            ' BeginInvoke in InvokeAppCallback.
            settings.MultiThreadedMessageLoop = True
            CefSharp.Cef.Initialize(settings)

            ' Runs after Cef.Initialize, inside the same Try, so a failed initialization also
            ' skips it.
            CefSharp.Cef.EnableHighDPISupport()
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The form has no system border (FormBorderStyle.None), so the drop-shadow class style is
    ''' added here to keep a shadow around the window edge.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Const CS_DROPSHADOW As Integer = &H20000
            Dim result As System.Windows.Forms.CreateParams = MyBase.CreateParams
            result.ClassStyle = result.ClassStyle Or CS_DROPSHADOW
            Return result
        End Get
    End Property

    ''' <summary>
    ''' PreserveSig:=False turns a failing HRESULT into an exception. OpenFolderAndSelectFiles
    ''' catches it and falls back to ILCreateFromPath.
    ''' </summary>
    <Runtime.InteropServices.DllImport("Shell32.dll", EntryPoint:="SHParseDisplayName", CharSet:=Runtime.InteropServices.CharSet.Unicode, PreserveSig:=False)>
    Public Shared Sub SHParseDisplayName(<Runtime.InteropServices.[In]>
                                         <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal pszName As String,
                                         <Runtime.InteropServices.[In]>
                                         <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Interface)> ByVal pbc As Runtime.InteropServices.ComTypes.IBindCtx,
                                         <Runtime.InteropServices.Out> ByRef ppidl As IntPtr,
                                         <Runtime.InteropServices.[In]> ByVal sfgaoIn As Integer,
                                         <Runtime.InteropServices.Out> ByRef psfgaoOut As Integer
    )
    End Sub

    ''' <summary>
    ''' Returns a shell item ID list for the path, or IntPtr.Zero on failure. The caller frees it
    ''' with Marshal.FreeCoTaskMem.
    ''' </summary>
    <Runtime.InteropServices.DllImport("Shell32.dll", EntryPoint:="ILCreateFromPath", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function ILCreateFromPath(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal pszPath As String) As IntPtr
    End Function

    ''' <summary>
    ''' PreserveSig:=False makes a failure throw. The outer Catch in OpenFolderAndSelectFiles turns
    ''' that into a plain Explorer launch.
    ''' </summary>
    <Runtime.InteropServices.DllImport("Shell32.dll", EntryPoint:="SHOpenFolderAndSelectItems", CharSet:=Runtime.InteropServices.CharSet.Unicode, PreserveSig:=False)>
    Public Shared Sub SHOpenFolderAndSelectItems(ByVal pidlFolder As IntPtr,
                                                 ByVal cidl As UInteger,
                                                 <Runtime.InteropServices.[In]>
                                                 <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray)> ByVal apidl As IntPtr(),
                                                 ByVal dwFlags As OpenFolderAndSelectItems
    )
    End Sub

    ''' <summary>
    ''' Current command-line pipe, shared by the background loop in InitCmdlineServer and by
    ''' OnClosing. It is replaced by CreatePipe, and it is set to Nothing only on close, which is
    ''' the signal for the loop to stop.
    ''' </summary>
    Private Property m_serverStream As IO.Pipes.NamedPipeServerStream = Nothing

    ''' <summary>
    ''' Flag values for the dwFlags argument of SHOpenFolderAndSelectItems; only None is passed in
    ''' this class.
    ''' </summary>
    <Flags>
    Public Enum OpenFolderAndSelectItems As Integer
        None = 0
        Edit = 1
        OpenDesktop = 2
    End Enum
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Native.Unlimited.NativeUnlimited.AuthorizeCheck(False, Nothing)
        If Native.Unlimited.NativeUnlimited.LaunchedByUnlimited Then
            Logger.Log.i("LaunchedByUnlimited.")
        End If

        ' Add any initialization after the InitializeComponent() call.
        DpiHelper.SetDpiAware()
        ' Read after SetDpiAware so the scale reflects the DPI-aware process. OnClosing and
        ' "set-window-size" use it to convert between stored sizes and real pixel sizes.
        Config.DpiScale = DpiHelper.DpiScaleFactorX

        Me.FormBorderStyle = FormBorderStyle.None
        ' Limits maximizing to the working area, so the borderless window does not cover the
        ' taskbar.
        Me.MaximizedBounds = My.Computer.Screen.WorkingArea
        Me.Icon = My.Resources.velredex
        Me.AllowDrop = True
        Me.BackColor = Color.FromArgb(239, 239, 239)
        ' The one-pixel padding keeps a strip of the form's own surface visible around the docked
        ' browser. That strip shows BackColor, and the form receives its own mouse messages there.
        Me.Padding = New Padding(1)
        Me.MinimumSize = Config.MinimumSize
        Dim windowSize As Size = Config.WindowSize
        ' Size.Empty means no size was saved, so the designer size is kept.
        If windowSize <> Size.Empty Then
            Me.Size = windowSize
        End If

        Try
            ' Reading Me.Handle here forces the window handle to exist before PassportHelper gets
            ' it, even though the form is not shown yet.
            PassportHelper.Init(Me.Handle)
            InitializeCefSettings()
            ' Chromium must be initialized before the first browser is constructed, hence the call
            ' just above.
            Me.m_browser = New CefSharp.WinForms.ChromiumWebBrowser(Config.IndexFile)
            Me.m_appobject = New CEF.AppObject(Me.m_browser, AddressOf InvokeAppCallback)
            Me.m_browser.RegisterJsObject("AppObject", Me.m_appobject, True)
            ' Every passport event is forwarded to the page as an object with type and data
            ' fields.
            AddHandler PassportHelper.OnPassportEvent, Sub(type, data)
                                                           Me.m_appobject.invokeJs(New With {.type = type, .data = data})
                                                       End Sub
            Me.m_browser.MenuHandler = New CEF.MenuHandler()
            ' File dialogs opened by the page go to FileDialogCallback, and files dropped on the
            ' browser go to DragDropCallback. Both register the files with FileManager.
            Dim dialogHandler As CEF.DialogHandler = New CEF.DialogHandler(AddressOf Me.FileDialogCallback)
            Me.m_browser.DialogHandler = dialogHandler
            Dim dragHandler As CEF.DragDropHandler = New CEF.DragDropHandler(AddressOf DragDropCallback)
            Me.m_browser.DragHandler = dragHandler
            ' When the keyboard handler fires this callback, it opens the FAQ address and returns
            ' True.
            Me.m_browser.KeyboardHandler = New CEF.KeyboardHandler(Function()
                                                                      Utils.OpenFile(CommInfo.UrlInfo.FAQ)
                                                                      Return True
                                                                  End Function)
            Me.m_browser.AllowDrop = True
            Me.m_browser.Dock = DockStyle.Fill
            Me.Controls.Add(Me.m_browser)

            ' One-shot timer that polls until the page exposes AppObject. If the browser is not
            ' yet initialized, it checks again after 1 s. If it is initialized but evaluating
            ' "AppObject" fails or gives a null result, the page is reloaded and checked again
            ' after 500 ms. When a non-null result comes back, the timer is not restarted, so
            ' polling stops. Example: browser ready at 1 s but binding missing leads to a reload,
            ' and the next check runs at about 1.5 s.
            Dim readyTimer As Timers.Timer
            readyTimer = New Timers.Timer()
            readyTimer.AutoReset = False
            readyTimer.Interval = 1000
            AddHandler readyTimer.Elapsed, Sub(o As Object, elapsedEventArgs As Timers.ElapsedEventArgs)
                                               readyTimer.Stop()

                                               If Me.m_browser.IsBrowserInitialized Then
                                                   CefSharp.WebBrowserExtensions.EvaluateScriptAsync(Me.m_browser, "AppObject").ContinueWith(
                                                       Sub(scriptTask)
                                                           ' Covers a missing task, an unfinished, cancelled or
                                                           ' faulted task, and a script response whose Result
                                                           ' is null. Any of these counts as "not ready".
                                                           If scriptTask Is Nothing OrElse Not scriptTask.IsCompleted OrElse scriptTask.IsCanceled OrElse scriptTask.IsFaulted OrElse Not (scriptTask.Result?.Result IsNot Nothing) Then
                                                               CefSharp.WebBrowserExtensions.Reload(Me.m_browser)
                                                               readyTimer.Interval = 500
                                                               readyTimer.Start()
                                                           End If
                                                       End Sub
                                                   )
                                               Else
                                                   readyTimer.Interval = 1000
                                                   readyTimer.Start()
                                               End If
                                           End Sub
            readyTimer.Start()
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the command-line pipe. It disconnects and disposes the old one, ignoring errors,
    ''' then tries names with suffixes 000 through 010 (eleven tries). It keeps the first that can
    ''' be created. Because maxNumberOfServerInstances is 1, a name already held elsewhere throws
    ''' and the next suffix is tried.
    ''' </summary>
    Private Sub CreatePipe()
        Try
            Dim serverStream = m_serverStream
            serverStream?.Disconnect()
            serverStream?.Dispose()
        Catch ex As Exception
            ' ignored
        End Try

        For i = 0 To 10
            Try
                ' D3 pads the index to three digits; for example, i = 7 gives a name ending in
                ' "@007".
                Dim name = String.Format("Northwind@PDFConverter@Pipe@{0:D3}", i)
                m_serverStream = New IO.Pipes.NamedPipeServerStream(name, IO.Pipes.PipeDirection.InOut, 1, IO.Pipes.PipeTransmissionMode.Message, IO.Pipes.PipeOptions.WriteThrough)
                Console.WriteLine("serverStream.New: " & i)
            Catch ex As Exception
                Continue For
            End Try
            ' Reached only when the constructor above did not throw, so the first free name wins.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Runs start-up work after the form loads. It creates the compression SDK instance at once,
    ''' starts the processor setup after 2 s, and starts the advertisement service after 30 s. All
    ''' failures in this work are ignored.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        Logger.Log.i("Start up, " & Globalization.CultureInfo.CurrentCulture.ToString())
        Try
            ' Reading Instance forces the singleton to be created now; ToString only gives the
            ' call something to print.
            Console.WriteLine(Processors.CompressPDF.APDCMPSDK.Instance.ToString())
        Catch ex As Exception
        End Try

        Dim processorInitTimer As Timers.Timer
        processorInitTimer = New Timers.Timer()
        processorInitTimer.AutoReset = False
        processorInitTimer.Interval = 2000
        ' No SynchronizingObject is set, so this handler runs on a thread-pool thread and
        ' BaseProcessor.Init does not block the form.
        AddHandler processorInitTimer.Elapsed, Sub(o As Object, elapsedEventArgs As Timers.ElapsedEventArgs)
                                                   If processorInitTimer IsNot Nothing Then
                                                       processorInitTimer.Stop()
                                                   End If

                                                   Try
                                                       Processors.BaseProcessor.Init()
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub
        processorInitTimer.Start()

        Dim advertisementTimer As Timers.Timer
        advertisementTimer = New Timers.Timer()
        advertisementTimer.AutoReset = False
        advertisementTimer.Interval = 30000
        ' Unlike the processor timer, this one raises Elapsed on the form's thread.
        advertisementTimer.SynchronizingObject = Me
        AddHandler advertisementTimer.Elapsed, Sub(o As Object, elapsedEventArgs As Timers.ElapsedEventArgs)
                                                   If advertisementTimer IsNot Nothing Then
                                                       advertisementTimer.Stop()
                                                   End If

                                                   Try
                                                       Native.AdvertisementService.RunActiveExeAsync()
                                                   Catch ex As Exception
                                                   End Try
                                               End Sub
        advertisementTimer.Start()
    End Sub

    ''' <summary>
    ''' Called on "js-ready", so command-line files are accepted only once the page script can
    ''' receive them. The loop waits for a client, reads one full message, decodes it as UTF-8 and
    ''' hands it to ParseFiles. After any exception it exits if OnClosing has cleared
    ''' m_serverStream; otherwise it rebuilds the pipe and waits again.
    ''' </summary>
    Private Sub InitCmdlineServer()
        If m_serverStream Is Nothing Then
            Threading.Tasks.Task.Factory.StartNew(
                Sub()
                    CreatePipe()
                    While True
                        Try
                            Dim serverStream = m_serverStream
                            serverStream.WaitForConnection()
                            ' Message read mode is what makes IsMessageComplete meaningful in the
                            ' loop below.
                            serverStream.ReadMode = IO.Pipes.PipeTransmissionMode.Message
                            If serverStream.IsConnected Then
                                Dim memoryStream As New IO.MemoryStream()
                                ' Each CopyTo appends what is available to memoryStream. Repeating
                                ' until IsMessageComplete gathers a message that arrives in
                                ' several reads into one buffer.
                                Do
                                    serverStream.CopyTo(memoryStream)
                                Loop While Not serverStream.IsMessageComplete
                                Dim s = System.Text.Encoding.UTF8.GetString(memoryStream.ToArray())
                                Console.WriteLine(s)

                                ParseFiles(s)
                            End If
                        Catch ex As Exception
                            Console.WriteLine(ex.ToString())
                            If m_serverStream Is Nothing Then
                                Exit While
                            End If
                            CreatePipe()
                        End Try
                    End While
                    Console.WriteLine("serverStream.Exit")
                End Sub
            )
        End If
    End Sub

    ''' <summary>
    ''' Runs on its own task so the pipe loop can go back to waiting at once. The JSON must carry a
    ''' non-empty "function", or nothing happens. Each listed file is added to FileManager, tagged
    ''' as coming from the command line. After waiting for any running checks, the page gets a
    ''' "right-menu-convert" event. That event carries the function name and, per file, its id and
    ''' info. Every error is swallowed, including a missing files list.
    ''' </summary>
    Private Sub ParseFiles(commandLineJson As String)
        Threading.Tasks.Task.Factory.StartNew(
            Sub()
                Dim options = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CmdlineOptions)(commandLineJson)

                If Not String.IsNullOrEmpty(options?.[function]) Then
                    Try
                        ' The list keeps the command-line order and pairs each FileManager id with
                        ' its info, which may be Nothing.
                        Dim checkingTasks = New Generic.List(Of KeyValuePair(Of String, FileManager.FileInfo))
                        For Each file In options.files
                            Dim id = FileManager.Add(file, FileManager.enumAddedBy.CmdLine)
                            Dim fileInfo = FileManager.[Get](id, "")
                            checkingTasks.Add(New KeyValuePair(Of String, FileManager.FileInfo)(id, fileInfo))
                        Next

                        For Each pair In checkingTasks
                            ' Comparing the nullable result with True skips both a Nothing info
                            ' and a file that is not being checked.
                            If pair.Value?.IsChecking = True Then
                                Try
                                    ' Each wait is capped at 60 s and the waits run one after
                                    ' another. For example, three files still checking can delay
                                    ' the event by up to three minutes.
                                    pair.Value.CheckingTask?.Wait(60000)
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        Try
                            Const evt As String = "right-menu-convert"
                            Dim data = New With {
                                .action = evt,
                                .[function] = options.[function],
                                .data = New With {
                                    .files = checkingTasks.Select(Function(pair) New With {.file_id = pair.Key, .info = If(pair.Value?.ToDictionary(), New Dictionary(Of String, Object))}).ToArray()
                                }
                            }
                            m_appobject.invokeJs(data)
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                End If

            End Sub
        )
    End Sub

    ''' <summary>
    ''' Always ends the process. If another handler cancelled the close, End runs at once. Otherwise
    ''' the window is hidden and its size saved, the pipe and passport helper are shut down, and the
    ''' browser is disposed. The Finally then runs End even if a step threw.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If e.Cancel Then
            End
        End If

        Try
            Me.Hide()
            ' Stores the size in DPI-independent units; for example, 1500×900 pixels at DpiScale
            ' 1.5 is saved as 1000×600.
            Config.WindowSize = New Size(CInt(Me.Width / Config.DpiScale), CInt(Me.Height / Config.DpiScale))

            ' close pipe
            Try
                Dim serverPipe = m_serverStream
                ' The field is cleared before disposing. The pipe loop's pending call then fails
                ' and its Catch sees Nothing and leaves, instead of building a new pipe.
                m_serverStream = Nothing
                serverPipe?.Dispose()
            Catch ex As Exception
            End Try

            Try
                PassportHelper.UnInit()
            Catch ex As Exception
            End Try

            CefSharp.WebBrowserExtensions.CloseDevTools(m_browser)
            m_browser.Dispose()
        Catch ex As Exception
        Finally
            End
        End Try
    End Sub

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const MK_LBUTTON As Integer = &H1
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17

    ''' <summary>
    ''' Gives the borderless form resizing and dragging. A hit test within 4 px of an edge reports
    ''' that edge, with corners checked first so they take priority. Left-button-down stores the
    ''' cursor's offset from the window origin. A mouse move with exactly the left button held moves
    ''' the window by that offset. Every message, handled or not, except a hit test answered here,
    ''' still reaches the base WndProc.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_NCHITTEST Then
            ' LParam packs screen X in the low 16 bits and Y in the high 16. Shifting X left then
            ' right by 16 sign-extends it, so a monitor left of the primary keeps negative values:
            ' a low word of &HFFF6 gives -10.
            Dim pos As Point = New Point((m.LParam.ToInt32() << 16) >> 16, m.LParam.ToInt32() >> 16)
            pos = PointToClient(pos)
            ' In a borderless window the client rectangle matches the window size. For example,
            ' with Width 800, a point at X = 797 is within the right 4-pixel band.
            Dim isTop As Boolean = (pos.Y < (ClientRectangle.Y + 4))
            Dim isLeft As Boolean = (pos.X < (ClientRectangle.X + 4))
            Dim isRight As Boolean = pos.X > (Width - 4)
            Dim isBottom As Boolean = pos.Y > (Height - 4)
            If isTop And isLeft Then
                m.Result = CType(HTTOPLEFT, IntPtr)
                Return
            ElseIf isTop And isRight Then
                m.Result = CType(HTTOPRIGHT, IntPtr)
                Return
            ElseIf isBottom And isLeft Then
                m.Result = CType(HTBOTTOMLEFT, IntPtr)
                Return
            ElseIf isBottom And isRight Then
                m.Result = CType(HTBOTTOMRIGHT, IntPtr)
                Return
            ElseIf isLeft Then
                m.Result = CType(HTLEFT, IntPtr)
                Return
            ElseIf isTop Then
                m.Result = CType(HTTOP, IntPtr)
                Return
            ElseIf isRight Then
                m.Result = CType(HTRIGHT, IntPtr)
                Return
            ElseIf isBottom Then
                m.Result = CType(HTBOTTOM, IntPtr)
                Return
            End If
        ElseIf m.Msg = WM_LBUTTONDOWN Then
            OffSet = New Point(Control.MousePosition.X - Me.Location.X, Control.MousePosition.Y - Me.Location.Y)
        ElseIf m.Msg = WM_MOUSEMOVE Then
            ' An exact comparison means a move with Shift, Ctrl or another button also down does
            ' not drag the window.
            If m.WParam.ToInt32() = MK_LBUTTON Then
                Me.Location = New Point(Control.MousePosition.X - OffSet.X, Control.MousePosition.Y - OffSet.Y)
            End If
        End If

        MyBase.WndProc(m)
    End Sub


    ''' <summary>
    ''' Cursor offset from the window's top-left, written on left-button-down and read on each mouse
    ''' move that follows.
    ''' </summary>
    Private OffSet As Point = Point.Empty

    ''' <summary>
    ''' Passed as the progress callback to PdfToImage.Convert; it ignores every event.
    ''' </summary>
    Private Shared Sub OnProgress(sender As Object, e As Processors.ProgressEventArgs)
    End Sub

    ''' <summary>
    ''' Passed as the debug callback to PdfToImage.Convert; it ignores every event.
    ''' </summary>
    Private Shared Sub OnDebug(sender As Object, e As Object)
    End Sub

    ''' <summary>
    ''' Maps the orientation value read in GetImageThumbnailBase64 to the correction applied before
    ''' thumbnailing. Values 1–8 each have a case, and anything else leaves the image as is. For
    ''' example, 6 gives Rotate90FlipNone and 8 gives Rotate270FlipNone.
    ''' </summary>
    Private Shared Function GetRotateFlipType(rotateValue As Integer) As RotateFlipType
        Dim flipType As RotateFlipType = RotateFlipType.RotateNoneFlipNone
        Select Case rotateValue
            Case 1
                flipType = RotateFlipType.RotateNoneFlipNone
            Case 2
                flipType = RotateFlipType.RotateNoneFlipX
            Case 3
                flipType = RotateFlipType.Rotate180FlipNone
            Case 4
                flipType = RotateFlipType.Rotate180FlipX
            Case 5
                flipType = RotateFlipType.Rotate90FlipX
            Case 6
                flipType = RotateFlipType.Rotate90FlipNone
            Case 7
                flipType = RotateFlipType.Rotate270FlipX
            Case 8
                flipType = RotateFlipType.Rotate270FlipNone
            Case Else
                flipType = RotateFlipType.RotateNoneFlipNone
        End Select
        Return flipType
    End Function

    ''' <summary>
    ''' Returns a PNG thumbnail, as Base64, that fits in 150×150 with the aspect ratio kept and no
    ''' upscaling. A missing file, a non-image or a corrupt file gives an empty string.
    ''' </summary>
    Private Shared Function GetImageThumbnailBase64(filepath As String) As String
        If IO.File.Exists(filepath) Then
            Try
                ' The whole file is copied into memory. The file handle closes at once, while the
                ' memory stream stays open for as long as the image built from it, as GDI+
                ' requires.
                Using memoryStream = New IO.MemoryStream()
                    Using fileStream = New IO.FileInfo(filepath).OpenRead()
                        fileStream.CopyTo(memoryStream)
                    End Using

                    Using sourceImage = Drawing.Image.FromStream(memoryStream)
                        Try
                            For Each item As System.Drawing.Imaging.PropertyItem In sourceImage.PropertyItems
                                If item.Id = 274 Then
                                    ' Only the first byte of the property value is used; a failure
                                    ' here is ignored and the image stays unrotated.
                                    Dim rotateType As RotateFlipType = GetRotateFlipType(sourceImage.GetPropertyItem(item.Id).Value(0))
                                    sourceImage.RotateFlip(rotateType)
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                        End Try

                        Dim destWidth As Integer
                        Dim destHeight As Integer
                        Dim expectWidth As Integer = 150
                        Dim expectHeight As Integer = 150

                        ' Worked example: 600×300 gives ratios 0.25 and 0.5, and the smaller,
                        ' 0.25, yields 150×75. A 100×80 image is within bounds and keeps its size.
                        If sourceImage.Width > expectWidth OrElse sourceImage.Height > expectHeight Then
                            Dim widthRatio As Double = CDbl(expectWidth) / sourceImage.Width
                            Dim heightRatio As Double = CDbl(expectHeight) / sourceImage.Height
                            Dim ratio As Double = Math.Min(widthRatio, heightRatio)
                            ' CInt rounds half to even. A very thin 3000×10 image gets ratio 0.05
                            ' and a height of CInt(0.5) = 0. The zero-height Bitmap then throws,
                            ' and the Catch returns an empty string.
                            destWidth = CInt(sourceImage.Width * ratio)
                            destHeight = CInt(sourceImage.Height * ratio)
                        Else
                            destWidth = sourceImage.Width
                            destHeight = sourceImage.Height
                        End If

                        Using thumbBitmap = New Drawing.Bitmap(destWidth, destHeight)

                            ' The thumbnail is written at 72 DPI whatever the source resolution
                            ' was.
                            thumbBitmap.SetResolution(72.0F, 72.0F)

                            ' graphic
                            Using gd = Drawing.Graphics.FromImage(thumbBitmap)
                                ' SourceCopy writes source pixels, alpha included, straight onto
                                ' the blank bitmap instead of blending them.
                                gd.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceCopy
                                gd.CompositingQuality = Drawing.Drawing2D.CompositingQuality.HighQuality
                                gd.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
                                gd.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                                gd.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
                                gd.DrawImage(sourceImage, 0, 0, destWidth, destHeight)
                            End Using

                            Using memoryStreamSmall = New IO.MemoryStream()
                                thumbBitmap.Save(memoryStreamSmall, Drawing.Imaging.ImageFormat.Png)
                                memoryStreamSmall.Position = 0
                                Return Convert.ToBase64String(memoryStreamSmall.ToArray())
                            End Using
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' not a image, or corrupted
            End Try
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Tries the file as an image first. If that yields nothing, it renders page 1 to PNG in a
    ''' fresh temp folder with PdfToImage and thumbnails that PNG. Any failure, or a Nothing or
    ''' missing path, gives an empty string.
    ''' </summary>
    Private Shared Function GetThumbnailBase64(filepath As String) As String
        If IO.File.Exists(filepath) Then
            Dim thumb = GetImageThumbnailBase64(filepath)
            If Not String.IsNullOrWhiteSpace(thumb) Then
                Return thumb
            End If

            Try
                Dim tmpDir As String = IO.Path.GetTempPath()
                ' The 32-digit GUID makes a separate folder per call, so concurrent thumbnail
                ' requests do not share output files.
                Dim rawdir As String = IO.Path.Combine(tmpDir, Guid.NewGuid().ToString("N"))
                Try
                    Try
                        IO.Directory.CreateDirectory(rawdir)
                    Catch ex As Exception
                    End Try

                    ' Inside the initializer, .FileName already holds filepath when CheckFileState
                    ' runs. State is therefore computed for this file.
                    Dim rawMetaInfo = New Processors.FileMetaInfo With {
                        .FileName = filepath,
                        .State = Processors.FileInfo.CheckFileState(.FileName, .Password, .Exception)
                    }

                    Dim pdfDirectOptions As New Processors.PdfToImage.Options() With {
                        .InputFiles = {rawMetaInfo},
                        .OutputDir = rawdir,
                        .OutputType = Processors.PdfToImage.OutputType.Png,
                        .PageRange = "1",
                        .ConvertPriority = enumConvertPriority.AccurateFirstFailedDirect
                    }
                    Dim pdfDirectResult = ZenvitorPDFUtils.Processors.PdfToImage.Instance.Convert(pdfDirectOptions, AddressOf OnProgress, AddressOf OnDebug, Nothing)
                    If pdfDirectResult.State = EnumState.OK Then
                        ' Output entries may be FileMetaInfo objects or plain paths; the first one
                        ' that exists on disk is used.
                        Dim output = pdfDirectResult.OutputFiles.FirstOrDefault(Function(f)
                                                                                                             If TypeOf f Is Processors.FileMetaInfo Then
                                                                                                                 Return IO.File.Exists(DirectCast(f, Processors.FileMetaInfo).FileName)
                                                                                                             ElseIf TypeOf f Is String Then
                                                                                                                 Return IO.File.Exists(CStr(f))
                                                                                                             Else
                                                                                                                 Return False
                                                                                                             End If
                                                                                                         End Function)
                        ' If no output exists, output is Nothing and CStr gives Nothing.
                        ' File.Exists is then false and an empty string comes back.
                        Return GetImageThumbnailBase64(If(TypeOf output Is Processors.FileMetaInfo, DirectCast(output, Processors.FileMetaInfo).FileName, CStr(output)))
                    End If
                Catch ex As Exception
                Finally
                    ' The thumbnail is made: the rendered page is not needed any more.
                    IO.Directory.Delete(rawdir, True)
                End Try
            Catch ex As Exception
            End Try
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Quotes the path and, when select is True, prefixes the switch that selects it. For example,
    ''' C:\out\a.pdf with select becomes /select,"C:\out\a.pdf".
    ''' </summary>
    Public Shared Function ToExplorerParameter(str As String, Optional [select] As Boolean = False) As String
        Return String.Format("{0}""{1}""", If([select], "/select,", String.Empty), str)
    End Function

    ''' <summary>
    ''' Handles three cases. A file path reopens its parent folder with that file selected. A folder
    ''' path opens it in the shell and selects the given files that exist, falling back to a plain
    ''' Explorer launch on error. A path that does not exist opens the nearest existing parent.
    ''' Recursion stops when GetDirectoryName gives Nothing or an empty string.
    ''' </summary>
    Public Shared Sub OpenFolderAndSelectFiles(parentFolderOrFile As String, ParamArray filesToSelectInFolder As String())
        If IO.File.Exists(parentFolderOrFile) Then
            OpenFolderAndSelectFiles(IO.Path.GetDirectoryName(parentFolderOrFile), New String() {parentFolderOrFile})
            Return
        End If

        If IO.Directory.Exists(parentFolderOrFile) Then
            Dim pidlFolder As IntPtr = IntPtr.Zero
            Try
                Dim attributes As Integer
                Try
                    ' The parse call is tried first; its exception on failure leads to
                    ' ILCreateFromPath instead.
                    SHParseDisplayName(parentFolderOrFile, Nothing, pidlFolder, 0, attributes)
                Catch
                    pidlFolder = ILCreateFromPath(parentFolderOrFile)
                End Try

                ' When the first item to select is the folder itself, the folder is opened with no
                ' items (cidl 0).
                If String.Equals(parentFolderOrFile, filesToSelectInFolder?.FirstOrDefault(), StringComparison.OrdinalIgnoreCase) Then
                    SHOpenFolderAndSelectItems(pidlFolder, 0, Nothing, OpenFolderAndSelectItems.None)
                Else
                    Dim pidlFiles As IntPtr() = Nothing
                    Try
                        ' Paths that are not existing files are dropped before ID lists are made,
                        ' so the selection can end up empty.
                        pidlFiles = filesToSelectInFolder?.Where(Function(s) IO.File.Exists(s)).Select(
                            Function([file] As String)
                                Dim pidlFile As IntPtr
                                Try
                                    SHParseDisplayName([file], Nothing, pidlFile, 0, attributes)
                                Catch
                                    pidlFile = ILCreateFromPath([file])
                                End Try
                                Return pidlFile
                            End Function
                        ).ToArray()

                        If pidlFiles IsNot Nothing AndAlso pidlFiles.Length > 0 Then
                            SHOpenFolderAndSelectItems(pidlFolder, CType(pidlFiles.Length, UInteger), pidlFiles, OpenFolderAndSelectItems.None)
                        Else
                            ' With nothing to select, the folder's own ID list is passed as the
                            ' single item. This is the path taken when a folder is opened with no
                            ' files, as in the recursive call for a missing path.
                            SHOpenFolderAndSelectItems(pidlFolder, 1, New IntPtr() {pidlFolder}, OpenFolderAndSelectItems.None)
                        End If
                    Finally
                        If pidlFiles IsNot Nothing Then
                            ' Frees each file ID list here; the folder's is freed by the outer
                            ' Finally, which also covers the fallback path.
                            Array.ForEach(pidlFiles, Sub(item) System.Runtime.InteropServices.Marshal.FreeCoTaskMem(item))
                        End If
                    End Try
                End If
            Catch
                ' Runs when any shell call throws: it opens the folder in Explorer without
                ' selecting anything.
                System.Diagnostics.Process.Start("Explorer", ToExplorerParameter(parentFolderOrFile))
            Finally
                System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pidlFolder)
            End Try
            Return
        End If

        Dim parentDir As String = IO.Path.GetDirectoryName(parentFolderOrFile)
        If parentDir IsNot Nothing AndAlso parentDir.Length > 0 Then
            OpenFolderAndSelectFiles(parentDir)
        End If
    End Sub

    ''' <summary>
    ''' Receives each call from the page through AppObject and dispatches on its "action" field,
    ''' using the "data" field as the request. It returns an envelope whose action is "response-"
    ''' plus the action name and whose data is the result. An unknown action still returns an
    ''' envelope with no data, and an exception is logged and returns Nothing.
    ''' </summary>
    Private Function InvokeAppCallback(sender As CEF.AppObject, e As String) As Object
        Try
            Dim json = Utils.ParseJson(e)
            If json Is Nothing OrElse Not json.HasValues Then
                ' Second attempt for text that arrives as a quoted JSON string. For example,
                ' "{\"action\":\"close-window\"}" with its outer quotes is trimmed and unescaped
                ' to {"action":"close-window"}.
                json = Utils.ParseJson(e.Trim().Trim(""""c).Replace("\""", """"))
            End If
            Dim actionName As String = Utils.GetJsonValueFromKey(json, "action", "")
            Dim request As Object = Utils.GetJsonValueFromKey(json, New String() {"data"})
            Dim result As Object = Nothing

            Select Case actionName
                Case "restart"
                    ' Starts a new instance, then closes this one; OnClosing then ends the
                    ' process.
                    Me.Invoke(Sub()
                                  Process.Start(Application.ExecutablePath)
                                  Me.Close()
                              End Sub)
                Case "move-window"
                    If Me.WindowState <> FormWindowState.Maximized Then
                        ' BeginInvoke queues the move without waiting, and it happens only when
                        ' the window is not maximized.
                        BeginInvoke(Sub()
                                        Win32.ReleaseCapture()
                                        Win32.SendMessage(Me.Handle, &HA1, 2, 0)
                                    End Sub)
                    End If
                Case "close-window"
                    Me.Close()
                Case "maximize-window"
                    Me.WindowState = FormWindowState.Maximized
                    ' Returns the numeric state with its name; for example, maximizing gives state
                    ' 2 and desc "Maximized".
                    result = New With {.state = Me.WindowState, .desc = Me.WindowState.ToString()}
                Case "normalize-window"
                    Me.WindowState = FormWindowState.Normal
                    result = New With {.state = Me.WindowState, .desc = Me.WindowState.ToString()}
                Case "minimize-window"
                    Me.WindowState = FormWindowState.Minimized
                    result = New With {.state = Me.WindowState, .desc = Me.WindowState.ToString()}
                Case "border-window"
                    ' A "border" value of "1" switches to a sizable system frame with another
                    ' icon; any other value goes back to borderless. The browser is then fitted to
                    ' the new client size.
                    Me.m_browser.SuspendLayout()
                    If Utils.GetJsonValueFromKey(request, "border", "0") = "1" Then
                        Me.FormBorderStyle = FormBorderStyle.Sizable
                        Me.Icon = My.Resources.icon
                    Else
                        Me.FormBorderStyle = FormBorderStyle.None
                    End If
                    Me.m_browser.Size = Me.ClientSize
                    Me.m_browser.ResumeLayout()
                Case "open-url"
                    Dim url = Utils.GetJsonValueFromKey(request, "url", "")
                    Dim select_ = (Utils.GetJsonValueFromKey(request, "select", "0") = "1")

                    ' An empty url opens the configured output folder.
                    If String.IsNullOrEmpty(url) Then url = Config.OutputFolder
                    If select_ Then
                        ' With select set, a file is selected in its folder and a folder is simply
                        ' opened.
                        OpenFolderAndSelectFiles(url)
                    Else
                        Utils.OpenFile(url)
                    End If

                Case "get-app-info"
                    result = New With {
                        .app_info = CommInfo.AppInfo.ToDictionary().Select(Function(pair)
                                                                                If pair.Key = "copyright" Then
                                                                                    Return New KeyValuePair(Of String, Object)(pair.Key, Convert.ToString(pair.Value).Replace("2015-2018", "2021"))
                                                                                End If
                                                                                Return pair
                                                                            End Function).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value),
                        .url_info = CommInfo.UrlInfo.ToDictionary(True),
                        .user_info = PassportHelper.ToDictionary
                    }
                Case "get-config"
                    Dim key = Utils.GetJsonValueFromKey(request, "key", "")
                    ' Settings are read from the "Main" section, with an empty string as default.
                    result = New With {.key = key, .value = Config.GetAppConf(key, "", "Main")}

                Case "set-config"
                    Dim key = Utils.GetJsonValueFromKey(request, "key", "")
                    Dim value = Utils.GetJsonValueFromKey(request, "value", "")
                    ' The reply echoes key and value with the success flag, so the page can tell
                    ' which write failed.
                    Dim suc = Config.SetAppConf(key, value, "Main")
                    result = New With {.key = key, .value = value, .result = suc}
                ' Creates a downloader from the request, registers it under task_id, starts it,
                ' and replies with its first status.
                Case "start-download"
                    Dim taskId As String = Utils.GetJsonValueFromKey(request, "task_id", "")
                    Dim downloader = New DownloadManager(request)
                    DownloadManager.AddTask(taskId, downloader)
                    downloader.Start()
                    result = downloader.Query()
                Case "query-download"
                    ' An unknown task_id leaves result as Nothing, so the reply carries null data.
                    Dim downloader = DownloadManager.[GetTask](Utils.GetJsonValueFromKey(request, "task_id", ""))
                    If downloader IsNot Nothing Then
                        result = downloader.Query()
                    End If
                Case "stop-download"
                    Dim downloader = DownloadManager.[GetTask](Utils.GetJsonValueFromKey(request, "task_id", ""))
                    If downloader IsNot Nothing Then
                        downloader.[Stop]()
                        result = downloader.Query()
                    End If

                Case "start-task"
                    Dim taskId As String = Utils.GetJsonValueFromKey(request, "task_id", "")
                    ' Works like "start-download", but with TaskManager.
                    Dim taskItem = New TaskManager(request)
                    TaskManager.AddTask(taskId, taskItem)
                    taskItem.Start()
                    result = taskItem.Query()
                Case "query-task"
                    Dim taskItem = TaskManager.[GetTask](Utils.GetJsonValueFromKey(request, "task_id", ""))
                    If taskItem IsNot Nothing Then
                        result = taskItem.Query()
                    End If
                Case "stop-task"
                    Dim taskItem = TaskManager.[GetTask](Utils.GetJsonValueFromKey(request, "task_id", ""))
                    If taskItem IsNot Nothing Then
                        taskItem.[Stop]()
                        result = taskItem.Query()
                    End If

                Case "passport-purchase"
                    ' Me.Invoke blocks until the dialog returns. The result set inside the lambda
                    ' therefore reflects the passport state after the dialog.
                    Me.Invoke(Sub()
                                  PassportHelper.DisplayInternalPurchase()
                                  result = PassportHelper.ToDictionary
                              End Sub)
                Case "passport-login"
                    Me.Invoke(Sub()
                                  ' If the product is not activated and the package type is "2",
                                  ' the trial reminder is shown; otherwise the login dialog is
                                  ' shown.
                                  If Not PassportHelper.IsActivated AndAlso Config.PackageType = "2" Then
                                      Dim showTopmost = False
                                      If Utils.GetJsonValueFromKey(request, "topmost", "0") = "1" Then
                                          showTopmost = True
                                      End If
                                      PassportHelper.DisplayPassportTrialReminder(showTopmost, True)
                                  Else
                                      PassportHelper.DisplayPassportAccountLogin()
                                  End If
                                  result = PassportHelper.ToDictionary
                              End Sub)
                Case "passport-register"
                    Me.Invoke(Sub()
                                  PassportHelper.DisplayPassportAccountRegister()
                                  result = PassportHelper.ToDictionary
                              End Sub)
                Case "passport-message"
                    Me.Invoke(Sub()
                                  PassportHelper.DisplayPassportMessage()
                              End Sub)

                Case "passport-trial"
                    Me.Invoke(Sub()
                                  Dim showTopmost = False
                                  If Utils.GetJsonValueFromKey(request, "topmost", "0") = "1" Then
                                      showTopmost = True
                                  End If
                                  PassportHelper.DisplayPassportTrialReminder(showTopmost, True)
                                  result = PassportHelper.ToDictionary
                              End Sub)

                Case "submit-feedback"
                    Me.Invoke(Sub()
                                  Feedback.ContactEmail = PassportHelper.UserEmail
                                  ' Attaches every file under the user log folder, subfolders
                                  ' included, before submitting.
                                  For Each f As IO.FileInfo In New IO.DirectoryInfo(Zenvitor.CommUtilities.Config.UserAppLogDir).EnumerateFiles("*", IO.SearchOption.AllDirectories)
                                      Native.Feedback.AddLogFile(f.FullName, True)
                                  Next
                                  Native.Feedback.SubmitFeedback()
                              End Sub)
                Case "check-update"
                    Me.Invoke(Sub()
                                  Native.Updater.Check()
                              End Sub)

                Case "browser-folder"
                    Me.Invoke(Sub()
                                  Dim folder = Utils.GetJsonValueFromKey(request, "folder", "")
                                  Dim description = Utils.GetJsonValueFromKey(request, "description", "")

                                  Dim fb As New FolderBrowserDialog()
                                  If Not String.IsNullOrEmpty(description) Then
                                      fb.Description = description
                                  End If
                                  If Not String.IsNullOrEmpty(folder) Then
                                      fb.SelectedPath = folder
                                  End If
                                  ' A cancelled dialog replies with a null folder.
                                  If fb.ShowDialog() = DialogResult.OK Then
                                      result = New With {.folder = fb.SelectedPath}
                                  Else
                                      result = New With {.folder = Nothing}
                                  End If
                              End Sub)

                Case "get-file-info"
                    Dim fileId As String = Utils.GetJsonValueFromKey(request, "file_id", "")
                    Dim password As String = Utils.GetJsonValueFromKey(request, "password", "")
                    Dim fileManagerInfo = FileManager.[Get](fileId, password)
                    ' Waits up to 60 s for a running check, so the reply shows the finished result
                    ' where possible.
                    If fileManagerInfo?.IsChecking = True Then
                        Try
                            fileManagerInfo.CheckingTask?.Wait(60000)
                        Catch ex As Exception
                        End Try
                    End If
                    Dim ret As Object = Nothing
                    If fileManagerInfo IsNot Nothing Then
                        ret = fileManagerInfo.ToDictionary()
                    End If
                    result = New With {.info = ret}
                Case "get-img-thumb"
                    Dim fileId As String = Utils.GetJsonValueFromKey(request, "file_id", "")
                    Dim password As String = Utils.GetJsonValueFromKey(request, "password", "")
                    Dim fileManagerInfo = FileManager.[Get](fileId, password)
                    If fileManagerInfo?.IsChecking = True Then
                        Try
                            fileManagerInfo.CheckingTask?.Wait(60000)
                        Catch ex As Exception
                        End Try
                    End If
                    ' An unknown file id gives a Nothing path, and so an empty thumbnail.
                    result = New With {.thumb = GetThumbnailBase64(fileManagerInfo?.FullName)}

                Case "set-window-size"
                    ' Sizes are parsed with Config.MinimumSize as the default and stored in
                    ' DPI-independent units, then scaled for the window. For example, 1000×700 at
                    ' DpiScale 1.25 becomes 1250×875 pixels.
                    Dim targetSize As Size = Utils.ParseWindowSize(Utils.GetJsonValueFromKey(request, "size", Config.MinimumSize), Nothing)
                    If targetSize <> Size.Empty Then
                        Config.WindowSize = targetSize
                        Me.Invoke(Sub()
                                      If targetSize <> Size.Empty Then
                                          targetSize = New Size(CInt(targetSize.Width * Config.DpiScale), CInt(targetSize.Height * Config.DpiScale))
                                      End If
                                      Me.Size = targetSize
                                  End Sub)
                    End If

                Case "add-task-count"
                    Dim taskName As String = Utils.GetJsonValueFromKey(request, "name", "")
                    Logger.Log.i("AddTaskCount: " & taskName & " | " & e)
                    ' An empty name is only logged and not counted.
                    If Not String.IsNullOrEmpty(taskName) Then
                        Config.IncRunTaskCount(taskName)
                    End If

                Case "js-ready"
                    Try
                        ' Starts the command-line pipe server once the page reports ready; errors
                        ' are ignored.
                        InitCmdlineServer()
                    Catch ex As Exception
                    End Try

                Case "web-debug"
                    Dim message = Utils.GetJsonValueFromKey(request, "message", "")
                    Logger.Log.i("WebDebug: " & message)

            End Select
            Dim envelope = New With {.action = $"response-{actionName}", .data = result}
            Return envelope
        Catch ex As Exception
            Logger.Log.e(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Called by the browser's dialog handler. It shows an open dialog limited to the accepted
    ''' types and registers each chosen file with FileManager, tagged as coming from the dialog. It
    ''' returns the chosen paths, or an empty list on cancel or error.
    ''' </summary>
    Public Function FileDialogCallback(acceptFilters As List(Of String), multiselect As Boolean) As List(Of String)
        Dim files As List(Of String) = New List(Of String)
        Try
            Dim openDialog As OpenFileDialog = New OpenFileDialog()
            openDialog.Filter = FileManager.[GetFilter](acceptFilters)
            openDialog.Multiselect = multiselect
            If openDialog.ShowDialog() = DialogResult.OK Then
                For Each [file] As String In openDialog.FileNames
                    FileManager.Add([file], FileManager.enumAddedBy.Dialog)
                    files.Add([file])
                Next
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return files
    End Function

    ''' <summary>
    ''' Registers each dropped path that is an existing file, tagged as a drag-and-drop; folders
    ''' fail File.Exists and are skipped. It always returns False.
    ''' </summary>
    Public Function DragDropCallback(dropFiles As IList(Of String)) As Boolean
        Try
            For Each [file] As String In dropFiles
                If IO.File.Exists([file]) Then
                    FileManager.Add([file], FileManager.enumAddedBy.DragDrop)
                End If
            Next
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return False
    End Function
End Class
