' A stand-in for CefSharp's WinForms.ChromiumWebBrowser (CefSharp is not served by NuGet and runs
' only on Windows). It hands the page on to Debian's chromium: the page and the files beside it
' are served on 127.0.0.1, chromium shows them in an app window made a child of the control's X
' window (with xdotool), and a bridge script injected into the page carries the bound objects'
' calls, the queued scripts, and the file input, context menu and keyboard events back to the
' handlers set here; files dropped on the control reach the page as a drop.

Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CefSharp.WinForms

    Public Class ChromiumWebBrowser
        Inherits Control
        Implements IWebBrowser, IBrowser

        Private ReadOnly m_address As String
        Private ReadOnly m_url As String = Nothing
        Private ReadOnly m_listener As HttpListener = Nothing
        Private ReadOnly m_objects As New Dictionary(Of String, Object)
        Private ReadOnly m_methods As New Dictionary(Of String, String())
        Private ReadOnly m_scripts As New Queue(Of String)
        Private m_poller As Integer = 0
        Private m_chromium As Diagnostics.Process = Nothing
        Private m_profile As String = Nothing
        Private m_window As String = Nothing

        Public Property MenuHandler As IContextMenuHandler
        Public Property DialogHandler As IDialogHandler
        Public Property DragHandler As IDragHandler
        Public Property KeyboardHandler As IKeyboardHandler

        ''' <summary>
        ''' Starts serving the page at address (a file path) and the files beside it at a free port
        ''' of 127.0.0.1.
        ''' </summary>
        Public Sub New(address As String)
            m_address = IO.Path.GetFullPath(address)
            Try
                Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
                probe.Start()
                m_url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
                probe.Stop()
                m_listener = New HttpListener()
                m_listener.Prefixes.Add(m_url)
                m_listener.Start()
                m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
            Catch ex As Exception
                Console.Error.WriteLine("ChromiumWebBrowser: cannot serve the page: " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property IsBrowserInitialized As Boolean
            Get
                Return m_listener IsNot Nothing AndAlso m_listener.IsListening
            End Get
        End Property

        ''' <summary>
        ''' Binds obj to window[name] in the page: one function per public method, each a
        ''' synchronous call answered by CallRegisteredMethod.
        ''' </summary>
        Public Sub RegisterJsObject(name As String, obj As Object, Optional camelCaseJavascriptNames As Boolean = True)
            m_objects(name) = obj
            m_methods(name) = obj.GetType().GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly).
                Where(Function(m) Not m.IsSpecialName).
                Select(Function(m) If(camelCaseJavascriptNames, Char.ToLowerInvariant(m.Name(0)) & m.Name.Substring(1), m.Name)).
                Distinct().ToArray()
        End Sub

        Friend Function GetRegisteredObject(name As String) As Object
            Dim obj As Object = Nothing
            m_objects.TryGetValue(If(name, ""), obj)
            Return obj
        End Function

        ''' <summary>
        ''' Calls a public method (any case) of the object registered as objectName, as the page
        ''' does, and returns its result.
        ''' </summary>
        Public Function CallRegisteredMethod(objectName As String, methodName As String, ParamArray args As Object()) As Object
            Dim obj = GetRegisteredObject(objectName)
            If obj Is Nothing Then Throw New ArgumentException("No object is registered as " & objectName)
            Return CallByName(obj, methodName, CallType.Method, args)
        End Function

        ''' <summary>
        ''' Queues methodName('arg', ...) for the page, each argument escaped for a single-quoted
        ''' script string.
        ''' </summary>
        Public Sub ExecuteScriptAsync(methodName As String, ParamArray args As Object())
            Dim quoted = args.Select(Function(a) "'" & CStr(a).Replace("\", "\\").Replace("'", "\'").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n") & "'")
            QueueScript($"{methodName}({String.Join(", ", quoted)})")
        End Sub

        Private Sub ReloadPage(Optional ignoreCache As Boolean = False) Implements IBrowser.Reload
            QueueScript("location.reload()")
        End Sub

        Private Sub QueueScript(script As String)
            SyncLock m_scripts
                m_scripts.Enqueue(script)
                Threading.Monitor.PulseAll(m_scripts)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes the next queued script, waiting up to timeout ms for one; Nothing when none came
        ''' or a newer caller (a reloaded page's long poll) took over the wait.
        ''' </summary>
        Public Function TakeScript(Optional timeout As Integer = 5000) As String
            SyncLock m_scripts
                m_poller += 1
                Dim poller = m_poller
                Threading.Monitor.PulseAll(m_scripts)
                While m_scripts.Count = 0 AndAlso poller = m_poller
                    If Not Threading.Monitor.Wait(m_scripts, timeout) Then Exit While
                End While
                If m_scripts.Count = 0 OrElse poller <> m_poller Then Return Nothing
                Return m_scripts.Dequeue()
            End SyncLock
        End Function

        ''' <summary>
        ''' Asks DialogHandler.OnFileDialog on the UI thread for files, as the page's file input
        ''' does: Open or OpenMultiple, accept split on commas. Returns name, size and lastModified
        ''' (ms since the epoch, UTC) of each chosen file, or Nothing when cancelled.
        ''' </summary>
        Public Function ShowFileDialog(multiple As Boolean, accept As String) As JArray
            Dim handler = DialogHandler
            If handler Is Nothing Then Return Nothing
            Dim filters = If(accept, "").Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToList()
            Dim mode = If(multiple, CefFileDialogMode.OpenMultiple, CefFileDialogMode.Open)
            Dim callback As New FileDialogCallback()
            OnUiThread(Function() handler.OnFileDialog(Me, Me, mode, "", "", filters, 0, callback))
            If callback.Files Is Nothing Then Return Nothing
            Return DescribeFiles(callback.Files)
        End Function

        ''' <summary>
        ''' Name, size and lastModified (ms since the epoch, UTC) of each file that exists, as the
        ''' page's File objects carry them.
        ''' </summary>
        Private Shared Function DescribeFiles(files As IEnumerable(Of String)) As JArray
            Dim epoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Return New JArray(files.Where(AddressOf IO.File.Exists).Select(Function(f) New IO.FileInfo(f)).Select(
                Function(f) New JObject From {{"name", f.Name}, {"size", f.Length},
                                             {"lastModified", CLng(Math.Floor((f.LastWriteTimeUtc - epoch).TotalMilliseconds))}}))
        End Function

        ''' <summary>
        ''' Builds the page's context menu model and hands it to MenuHandler.OnBeforeContextMenu;
        ''' returns the items left (none: the page's menu is suppressed).
        ''' </summary>
        Public Function ShowContextMenu(linkUrl As String) As List(Of CefMenuCommand)
            Dim model As New MenuModel()
            MenuHandler?.OnBeforeContextMenu(Me, Me, Nothing, New ContextMenuParams(linkUrl, m_url), model)
            Return model.Items
        End Function

        ''' <summary>
        ''' Reports a keyup in the page to KeyboardHandler.OnKeyEvent; True when it was handled.
        ''' </summary>
        Public Function HandleKeyUp(keyCode As Integer) As Boolean
            Dim handler = KeyboardHandler
            Return handler IsNot Nothing AndAlso handler.OnKeyEvent(Me, Me, KeyType.KeyUp, keyCode, 0, CefEventFlags.None, False)
        End Function

        ''' <summary>
        ''' Hands files dropped on the control at a point of its client area to
        ''' DragHandler.OnDragEnter (Copy, Link and Move offered); unless it refused them (True),
        ''' queues the same drop for the page at that point.
        ''' </summary>
        Public Function DropFiles(files As IList(Of String), Optional at As Drawing.Point = Nothing) As Boolean
            Dim handler = DragHandler
            Dim refused = handler IsNot Nothing AndAlso handler.OnDragEnter(Me, Me, New DragData(files), DragOperationsMask.Copy Or DragOperationsMask.Link Or DragOperationsMask.Move)
            If Not refused Then QueueScript($"__cefDrop({at.X}, {at.Y}, {DescribeFiles(files).ToString(Formatting.None)})")
            Return refused
        End Function

        Protected Overrides Sub OnDragEnter(e As DragEventArgs)
            MyBase.OnDragEnter(e)
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
        End Sub

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            MyBase.OnDragDrop(e)
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing Then DropFiles(files, PointToClient(New Drawing.Point(e.X, e.Y)))
        End Sub

        Private Function OnUiThread(Of T)(work As Func(Of T)) As T
            Dim owner As Control = If(TopLevelControl, Me)
            If owner.InvokeRequired Then Return CType(owner.Invoke(work), T)
            Return work()
        End Function

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            StartChromium()
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            StartChromium()
        End Sub

        Protected Overrides Sub OnClientSizeChanged(e As EventArgs)
            MyBase.OnClientSizeChanged(e)
            FitChromium()
        End Sub

        ''' <summary>
        ''' Once the control is shown and the page served, starts chromium (CHROMIUM, default
        ''' chromium) with the page as an app window over the control's place on the screen, and
        ''' embeds that window when it shows.
        ''' </summary>
        Private Sub StartChromium()
            If m_chromium IsNot Nothing OrElse Not (Visible AndAlso IsHandleCreated AndAlso IsBrowserInitialized) Then Return
            Try
                Dim binary = Environment.GetEnvironmentVariable("CHROMIUM")
                m_profile = IO.Path.Combine(IO.Path.GetTempPath(), "chromium-" & Guid.NewGuid().ToString("N"))
                Dim bounds = RectangleToScreen(ClientRectangle)
                m_chromium = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(
                    If(String.IsNullOrEmpty(binary), "chromium", binary),
                    $"--app={m_url} --test-type --no-sandbox --no-first-run --disable-background-networking --disable-component-update --disable-sync --user-data-dir=""{m_profile}"" --window-position={bounds.X},{bounds.Y} --window-size={bounds.Width},{bounds.Height}") With {.UseShellExecute = False})
                Dim chromium = m_chromium, parent = Handle
                Threading.ThreadPool.QueueUserWorkItem(Sub() Embed(chromium, parent))
            Catch ex As Exception
                Console.Error.WriteLine("ChromiumWebBrowser: cannot start chromium: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Waits for chromium's visible window and makes it a child of the control's X window (its
        ''' Handle under Mono's X11 driver), as CefSharp's browser window is. The window is first
        ''' withdrawn, and a window manager then hands it back to the root before it moves.
        ''' </summary>
        Private Sub Embed(chromium As Diagnostics.Process, parent As IntPtr)
            Dim window As String = Nothing
            Do Until window IsNot Nothing OrElse chromium.HasExited
                Threading.Thread.Sleep(200)
                window = RunTool("xdotool", $"search --onlyvisible --pid {chromium.Id}").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
            Loop
            If window Is Nothing Then Return
            RunTool("xdotool", $"windowunmap --sync {window}")
            For i = 1 To 50
                If RegularExpressions.Regex.IsMatch(RunTool("xwininfo", $"-children -id {window}"), "Parent window id: \S+ \(the root window\)") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            RunTool("xdotool", $"windowreparent {window} {parent}")
            m_window = window
            FitChromium()
        End Sub

        ''' <summary>
        ''' Places the embedded window at 0,0 of the control with its client size, and maps it.
        ''' </summary>
        Private Sub FitChromium()
            If m_window Is Nothing Then Return
            Dim size = ClientSize
            RunTool("xdotool", $"windowmove {m_window} 0 0 windowsize {m_window} {size.Width} {size.Height} windowmap {m_window}")
        End Sub

        ''' <summary>
        ''' Runs an X tool (xdotool, xwininfo) to its end and returns what it printed.
        ''' </summary>
        Private Shared Function RunTool(name As String, arguments As String) As String
            Try
                Using tool = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(name, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    Dim output = tool.StandardOutput.ReadToEnd()
                    tool.WaitForExit()
                    Return output
                End Using
            Catch ex As Exception
                Console.Error.WriteLine($"ChromiumWebBrowser: cannot run {name}: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Ends chromium and stops serving.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                If m_chromium IsNot Nothing AndAlso Not m_chromium.HasExited Then
                    m_chromium.Kill()
                    m_chromium.WaitForExit(5000)
                End If
                If m_profile IsNot Nothing AndAlso IO.Directory.Exists(m_profile) Then IO.Directory.Delete(m_profile, True)
            Catch ex As Exception
            End Try
            Try
                If IsBrowserInitialized Then m_listener.Close()
            Catch ex As Exception
            End Try
            MyBase.Dispose(disposing)
        End Sub

        Private Sub OnRequest(result As IAsyncResult)
            Dim context As HttpListenerContext = Nothing
            Try
                context = m_listener.EndGetContext(result)
            Catch ex As Exception
            End Try
            Try
                If m_listener.IsListening Then m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
            Catch ex As Exception
            End Try
            If context IsNot Nothing Then Answer(context)
        End Sub

        Private Sub Answer(context As HttpListenerContext)
            Dim response = context.Response
            Dim body As Byte()
            Try
                Dim path = context.Request.Url.AbsolutePath
                If path.StartsWith("/__cef/") Then
                    Dim request As String
                    Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
                        request = reader.ReadToEnd()
                    End Using
                    response.ContentType = "text/plain; charset=utf-8"
                    body = Encoding.UTF8.GetBytes(If(AnswerBridge(path.Substring(7), If(request = "", New JObject(), JObject.Parse(request))), ""))
                Else
                    body = ServeFile(path, response)
                End If
            Catch ex As Exception
                response.StatusCode = 500
                body = Encoding.UTF8.GetBytes(ex.ToString())
            End Try
            Try
                response.AddHeader("Cache-Control", "no-store")
                response.ContentLength64 = body.Length
                response.OutputStream.Write(body, 0, body.Length)
                response.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Function AnswerBridge(kind As String, request As JObject) As String
            Select Case kind
                Case "call"
                    Dim args = request("args").Select(Function(a) If(TypeOf a Is JValue, CType(a, JValue).Value, a.ToString(Formatting.None))).ToArray()
                    Dim result = CallRegisteredMethod(request.Value(Of String)("object"), request.Value(Of String)("method"), args)
                    Return If(result Is Nothing OrElse TypeOf result Is String, CStr(result), JsonConvert.SerializeObject(result))
                Case "poll"
                    Return TakeScript(25000)
                Case "dialog"
                    Return If(ShowFileDialog(request.Value(Of Boolean)("multiple"), request.Value(Of String)("accept"))?.ToString(Formatting.None), "null")
                Case "menu"
                    Return If(ShowContextMenu(request.Value(Of String)("link")).Count = 0, "1", "0")
                Case "key"
                    Return If(HandleKeyUp(request.Value(Of Integer)("keyCode")), "1", "0")
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' The page (with the bridge script put first into its head) or a file beside it.
        ''' </summary>
        Private Function ServeFile(path As String, response As HttpListenerResponse) As Byte()
            Dim root = IO.Path.GetDirectoryName(m_address)
            Dim file = If(path = "/", m_address, IO.Path.GetFullPath(IO.Path.Combine(root, Uri.UnescapeDataString(path.TrimStart("/"c)))))
            If Not file.StartsWith(root & IO.Path.DirectorySeparatorChar) OrElse Not IO.File.Exists(file) Then
                response.StatusCode = 404
                Return Encoding.UTF8.GetBytes("Not found: " & path)
            End If
            Dim type As String = Nothing
            response.ContentType = If(m_types.TryGetValue(IO.Path.GetExtension(file).ToLowerInvariant(), type), type, "application/octet-stream")
            If file <> m_address Then Return IO.File.ReadAllBytes(file)
            Dim html = IO.File.ReadAllText(file)
            Dim tag = html.IndexOf("<head", StringComparison.OrdinalIgnoreCase)
            If tag < 0 Then tag = html.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
            Dim script = "<script>" & m_bridge.Replace("/*OBJECTS*/", JsonConvert.SerializeObject(m_methods)) & "</script>"
            Return Encoding.UTF8.GetBytes(html.Insert(If(tag < 0, 0, html.IndexOf(">"c, tag) + 1), script))
        End Function

        Private Shared ReadOnly m_types As New Dictionary(Of String, String) From {
            {".html", "text/html; charset=utf-8"}, {".htm", "text/html; charset=utf-8"},
            {".js", "text/javascript; charset=utf-8"}, {".css", "text/css; charset=utf-8"},
            {".json", "application/json"}, {".svg", "image/svg+xml"}, {".png", "image/png"},
            {".jpg", "image/jpeg"}, {".jpeg", "image/jpeg"}, {".gif", "image/gif"}, {".ico", "image/x-icon"},
            {".woff", "font/woff"}, {".woff2", "font/woff2"}, {".ttf", "font/ttf"}}

        ''' <summary>
        ''' Defines the bound objects (synchronous XMLHttpRequest per call), evaluates queued scripts
        ''' fetched by long poll once the page has loaded, and reports file inputs, context menus
        ''' and keyups; a chosen or dropped file comes back as a File with its name, size and
        ''' lastModified, and __cefDrop fires a drop with such files at a point.
        ''' F1's keydown is stopped: it would open chromium's own help page, which CEF does not have.
        ''' </summary>
        Private Shared ReadOnly m_bridge As String = "
(function () {
  var objects = /*OBJECTS*/;
  function post(kind, data) {
    var x = new XMLHttpRequest();
    x.open('POST', '/__cef/' + kind, false);
    x.send(JSON.stringify(data));
    return x.responseText;
  }
  Object.keys(objects).forEach(function (name) {
    var o = {};
    objects[name].forEach(function (m) {
      o[m] = function () { return post('call', { object: name, method: m, args: [].slice.call(arguments) }); };
    });
    window[name] = o;
  });
  function poll() {
    fetch('/__cef/poll', { method: 'POST' }).then(function (r) { return r.text(); }).then(function (s) {
      if (s) { try { (0, eval)(s); } catch (e) { console.error(e); } }
      poll();
    }, function () { setTimeout(poll, 1000); });
  }
  window.addEventListener('load', poll);
  function isFile(t) { return t instanceof HTMLInputElement && t.type === 'file'; }
  function transfer(files) {
    var dt = new DataTransfer();
    files.forEach(function (f) { dt.items.add(new File([new Uint8Array(f.size)], f.name, { lastModified: f.lastModified })); });
    return dt;
  }
  window.__cefDrop = function (x, y, files) {
    var target = document.elementFromPoint(x, y) || document.body;
    target.dispatchEvent(new DragEvent('drop', { bubbles: true, cancelable: true, clientX: x, clientY: y, dataTransfer: transfer(files) }));
  };
  function pick(input) {
    fetch('/__cef/dialog', { method: 'POST', body: JSON.stringify({ multiple: input.multiple, accept: input.accept }) })
      .then(function (r) { return r.json(); }).then(function (files) {
        if (!files) return;
        input.files = transfer(files).files;
        input.dispatchEvent(new Event('input', { bubbles: true }));
        input.dispatchEvent(new Event('change', { bubbles: true }));
      });
  }
  document.addEventListener('click', function (e) { if (isFile(e.target)) { e.preventDefault(); pick(e.target); } }, true);
  var click = HTMLInputElement.prototype.click;
  HTMLInputElement.prototype.click = function () { if (isFile(this) && !this.isConnected) pick(this); else click.call(this); };
  document.addEventListener('contextmenu', function (e) {
    var a = e.target.closest ? e.target.closest('a') : null;
    if (post('menu', { link: a ? a.href : '' }) === '1') e.preventDefault();
  });
  document.addEventListener('keyup', function (e) { if (post('key', { keyCode: e.keyCode }) === '1') e.preventDefault(); });
  document.addEventListener('keydown', function (e) { if (e.keyCode === 112) e.preventDefault(); });
})();
"

        Private Class MenuModel
            Implements IMenuModel
            Public ReadOnly Items As New List(Of CefMenuCommand) From {CefMenuCommand.Reload, CefMenuCommand.Copy}

            Public Function Clear() As Boolean Implements IMenuModel.Clear
                Items.Clear()
                Return True
            End Function
        End Class

        Private Class ContextMenuParams
            Implements IContextMenuParams

            Public Sub New(link As String, page As String)
                LinkUrl = link
                UnfilteredLinkUrl = link
                PageUrl = page
            End Sub

            Public ReadOnly Property LinkUrl As String Implements IContextMenuParams.LinkUrl
            Public ReadOnly Property UnfilteredLinkUrl As String Implements IContextMenuParams.UnfilteredLinkUrl
            Public ReadOnly Property PageUrl As String Implements IContextMenuParams.PageUrl
        End Class

        Private Class FileDialogCallback
            Implements IFileDialogCallback
            Public Files As List(Of String) = Nothing

            Public Sub [Continue](selectedAcceptFilter As Integer, filePaths As List(Of String)) Implements IFileDialogCallback.Continue
                Files = filePaths
            End Sub

            Public Sub Cancel() Implements IFileDialogCallback.Cancel
                Files = Nothing
            End Sub
        End Class

        Private Class DragData
            Implements IDragData

            Public Sub New(files As IList(Of String))
                FileNames = files
            End Sub

            Public ReadOnly Property FileNames As IList(Of String) Implements IDragData.FileNames
        End Class

    End Class

End Namespace
