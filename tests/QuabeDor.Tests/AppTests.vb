Imports System.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' The program's start, settings, counters and downloads, through AppObject.invokeApp.
''' </summary>
<Collection("App")>
Public Class AppTests
    ''' <summary>
    ''' The one frmMain shared by every test of the "App" collection, so settings changed here stay
    ''' changed for later tests unless put back.
    ''' </summary>
    Private ReadOnly m_app As AppFixture

    ''' <summary>
    ''' xUnit passes the collection's AppFixture, built once before the first test of the
    ''' collection.
    ''' </summary>
    Public Sub New(app As AppFixture)
        m_app = app
    End Sub

    <Fact>
    Public Sub StartBuildsTheBorderlessWindowWithAppObjectRegistered()
        Assert.Equal(FormBorderStyle.None, m_app.Form.FormBorderStyle)
        ' Evaluating the bare name only yields a non-null result when frmMain has bound AppObject
        ' into the page.
        Dim response = CefSharp.WebBrowserExtensions.EvaluateScriptAsync(m_app.Browser, "AppObject")
        Assert.True(response.Wait(5000))
        Assert.NotNull(response.Result.Result)
    End Sub

    <Fact>
    Public Sub SetConfigIsReadBackAndLanguageChangeReachesAppInfo()
        ' set-config answers with data.result, which is true when the value was stored.
        Dim answer = m_app.Invoke("set-config", New With {.key = "ConvertPriority", .value = "speed"})("data")
        Assert.True(CBool(answer("result")))
        Assert.Equal("speed", CStr(m_app.Invoke("get-config", New With {.key = "ConvertPriority"})("data")("value")))
        ' Sets the priority to quality so the shared form does not carry "speed" into other tests.
        m_app.Invoke("set-config", New With {.key = "ConvertPriority", .value = "quality"})

        m_app.Invoke("set-config", New With {.key = "Language", .value = "French"})
        Try
            ' Choosing "French" must show up as language code "fr"; the Finally puts English back
            ' even if this assertion fails.
            Assert.Equal("fr", CStr(m_app.Invoke("get-app-info")("data")("app_info")("language_code")))
        Finally
            m_app.Invoke("set-config", New With {.key = "Language", .value = "English"})
        End Try
        Assert.Equal("en", CStr(m_app.Invoke("get-app-info")("data")("app_info")("language_code")))
    End Sub

    <Fact>
    Public Sub EmptyOutputFolderFallsBackToTheDefaultFolder()
        ' An empty folder is not kept as such: get-config then gives a folder under My Documents,
        ' and it must exist on disk.
        m_app.Invoke("set-config", New With {.key = "OutputFolder", .value = ""})
        Dim folder = CStr(m_app.Invoke("get-config", New With {.key = "OutputFolder"})("data")("value"))
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), folder)
        Assert.True(IO.Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub AddTaskCountIsCountedInUserInfo()
        ' Read first, because other tests (the OCR text task) also raise this counter; only the
        ' difference of one is checked.
        Dim before = CInt(m_app.Invoke("get-app-info")("data")("user_info")("run_task_count_ocr_txt"))
        m_app.Invoke("add-task-count", New With {.name = "ocr_txt"})
        Dim userInfo = m_app.Invoke("get-app-info")("data")("user_info")
        Assert.Equal(before + 1, CInt(userInfo("run_task_count_ocr_txt")))
        ' The fixture runs with no account, so the user shows as not logged in and expired.
        Assert.False(CBool(userInfo("is_logged")))
        Assert.True(CBool(userInfo("is_expired")))
    End Sub

    ''' <summary>
    ''' Serves 64 KB at /file on a loopback port, and at /slow 1 KB then nothing for ten seconds.
    ''' </summary>
    Private Shared Function Serve() As String
        ' Port 0 lets the system pick a free loopback port; the listener is stopped at once so
        ' HttpListener can bind that port.
        Dim port = New Sockets.TcpListener(IPAddress.Loopback, 0)
        port.Start()
        Dim prefix = $"http://127.0.0.1:{CType(port.LocalEndpoint, IPEndPoint).Port}/"
        port.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        ' Threads of its own, not the pool's: a blocked pool would hold back WebClient's events.
        Dim accepting As New Threading.Thread(Sub()
                                                  While listener.IsListening
                                                      ' GetContext blocks until a request comes; each
                                                      ' request gets a thread of its own so the ten-second
                                                      ' /slow reply does not hold up others.
                                                      Dim context = listener.GetContext()
                                                      Dim worker As New Threading.Thread(Sub() Respond(context)) With {.IsBackground = True}
                                                      worker.Start()
                                                  End While
                                              End Sub) With {.IsBackground = True}
        accepting.Start()
        Return prefix
    End Function

    Private Shared Sub Respond(context As HttpListenerContext)
        Try
            Dim slow = context.Request.Url.AbsolutePath = "/slow"
            ' The length is always 65536, so on /slow the client knows only 1024 of 65536 bytes
            ' have come and stays in progress.
            context.Response.ContentLength64 = 65536
            context.Response.OutputStream.Write(New Byte(If(slow, 1023, 65535)) {}, 0, If(slow, 1024, 65536))
            If slow Then Threading.Thread.Sleep(10000)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function WaitDownload(taskId As String) As JToken
        Dim status As JToken = Nothing
        ' Polls every 100 ms for up to 300 tries (30 s) and returns the last status even if it
        ' never ended, so the assertion shows it.
        For i = 1 To 300
            status = m_app.Invoke("query-download", New With {.task_id = taskId})("data")
            If {"finished", "failed"}.Contains(CStr(status("state_desc")).ToLower()) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return status
    End Function

    <Fact>
    Public Sub DownloadsFinishInsideTheOutputFolderOnly()
        Dim server = Serve()
        Dim name = Guid.NewGuid().ToString("N") & ".bin"
        ' The task id and the file name are the same, so the finished file is expected at
        ' OutputFolder plus that name.
        m_app.Invoke("start-download", New With {.task_id = name, .url = server & "file", .filename = name})
        Dim status = WaitDownload(name)
        Assert.Equal("finished", CStr(status("state_desc")).ToLower())
        Assert.Equal(IO.Path.Combine(Config.OutputFolder, name), CStr(status("file")))
        Assert.Equal(65536L, New IO.FileInfo(CStr(status("file"))).Length)

        ' A name starting with "../" would land in the output folder's parent; the download must
        ' fail and leave nothing there.
        m_app.Invoke("start-download", New With {.task_id = "outside", .url = server & "file", .filename = "../" & name})
        Assert.Equal("failed", CStr(WaitDownload("outside")("state_desc")).ToLower())
        Assert.False(IO.File.Exists(IO.Path.Combine(Config.OutputFolder, "..", name)))
    End Sub

    <Fact>
    Public Sub StopDownloadCancelsItAsFailed()
        Dim name = Guid.NewGuid().ToString("N") & ".bin"
        m_app.Invoke("start-download", New With {.task_id = name, .url = Serve() & "slow", .filename = name})
        ' After 500 ms /slow has sent 1 KB and is sleeping, so the download is still in "progress"
        ' when stopped.
        Threading.Thread.Sleep(500)
        Assert.Equal("progress", CStr(m_app.Invoke("query-download", New With {.task_id = name})("data")("state_desc")).ToLower())
        m_app.Invoke("stop-download", New With {.task_id = name})
        Assert.Equal("failed", CStr(WaitDownload(name)("state_desc")).ToLower())
        ' A stopped download leaves no file behind in the output folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(Config.OutputFolder, name)))
    End Sub

    ''' <summary>
    ''' move-window while the left button is down: the window follows the pointer, keeping where
    ''' it was grabbed, until the button is up; after that the pointer no longer moves it.
    ''' </summary>
    <Fact>
    Public Sub MoveWindowFollowsThePointerUntilTheButtonIsUp()
        ' Location is read on the UI thread through Invoke.
        Dim start = CType(m_app.Form.Invoke(Function() m_app.Form.Location), Drawing.Point)
        ' The button is pressed at (200, 200) before move-window, so the window is grabbed there.
        Xdotool("mousemove 200 200 mousedown 1")
        Try
            m_app.Invoke("move-window")
            ' The empty Invoke returns only once the UI thread has handled what was queued before
            ' it.
            m_app.Form.Invoke(Sub()
                              End Sub)
            For i = 1 To 10
                ' Ten steps of (20, 10) end the pointer at (400, 300), an offset of (200, 100)
                ' from where it was grabbed.
                Xdotool($"mousemove {200 + 20 * i} {200 + 10 * i}")
                Threading.Thread.Sleep(30)
            Next
        Finally
            Xdotool("mouseup 1")
        End Try
        Threading.Thread.Sleep(500)
        ' After the button is up and 500 ms have passed, this move must not shift the window.
        Xdotool("mousemove 100 100")
        Threading.Thread.Sleep(200)
        ' Expected: the start plus the (200, 100) the pointer travelled, not the later move to
        ' (100, 100).
        Assert.Equal(start + New Drawing.Size(200, 100), CType(m_app.Form.Invoke(Function() m_app.Form.Location), Drawing.Point))
    End Sub

    Private Shared Sub Xdotool(arguments As String)
        ' Waits for xdotool to exit so each pointer step is done before the next line runs.
        Process.Start("xdotool", arguments).WaitForExit()
    End Sub
End Class
