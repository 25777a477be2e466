Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities

''' <summary>
''' The browser stand-in as frmMain joins it: the page's calls reach frmMain's handlers and the
''' app's calls reach the page's queue. Each hook used here is the one the page's bridge calls.
''' </summary>
<Collection("App")>
Public Class BrowserTests
    Private ReadOnly m_fixture As AppFixture

    Public Sub New(fixture As AppFixture)
        m_fixture = fixture
    End Sub

    <Fact>
    Public Sub InvokeAppReturnsFrmMainsEnvelope()
        Dim answer = m_fixture.Invoke("get-config", New With {.key = "BrowserTests"})
        Assert.Equal("response-get-config", answer.Value(Of String)("action"))
        Assert.Equal("BrowserTests", answer("data").Value(Of String)("key"))
    End Sub

    <Fact>
    Public Sub InvokeJsReachesThePageQueue()
        m_fixture.Browser.CallRegisteredMethod("AppObject", "invokeJs", "it's done in C:\out")
        Dim script As String
        Do
            script = m_fixture.Browser.TakeScript()
        Loop Until script Is Nothing OrElse script.Contains("it\'s done")
        Assert.Equal("InvokeJs('it\'s done in C:\\out')", script)
    End Sub

    <Fact>
    Public Sub FileDialogRunsFrmMainsDialogAndTheFileResolves()
        Dim file = MakeFile()
        ChooseInOpenDialog(file)
        Dim chosen = m_fixture.Browser.ShowFileDialog(False, ".txt")
        Assert.Equal(IO.Path.GetFileName(file), chosen.Single().Value(Of String)("name"))
        Assert.Equal(file, GetFileInfo(chosen.Single())?.Value(Of String)("full_name"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DroppedFileIsAddedResolvesAndReachesThePage()
        Dim file = MakeFile()
        Dim info = New IO.FileInfo(file)
        Assert.False(m_fixture.Browser.DropFiles({file}, New Drawing.Point(40, 30)))
        Dim dropped = New JObject From {{"name", info.Name}, {"size", info.Length},
                                        {"lastModified", New DateTimeOffset(info.LastWriteTimeUtc).ToUnixTimeMilliseconds()}}
        Assert.Equal(file, GetFileInfo(dropped)?.Value(Of String)("full_name"))
        Dim script As String
        Do
            script = m_fixture.Browser.TakeScript()
        Loop Until script Is Nothing OrElse script.Contains(info.Name)
        Assert.Equal($"__cefDrop(40, 30, [{dropped.ToString(Newtonsoft.Json.Formatting.None)}])", script)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ContextMenuModelComesBackEmpty()
        Assert.Empty(m_fixture.Browser.ShowContextMenu(""))
    End Sub

    <Fact>
    Public Sub F1IsHandled()
        Assert.True(m_fixture.Browser.HandleKeyUp(112))
        Assert.Contains(CommInfo.UrlInfo.FAQ, m_fixture.Opened())
    End Sub

    ''' <summary>
    ''' A file of its own for each test, so its name and size are the only entry of their hash.
    ''' </summary>
    Private Shared Function MakeFile() As String
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), $"browser-{Guid.NewGuid():N}.txt")
        IO.File.WriteAllText(file, "hello")
        Return file
    End Function

    ''' <summary>
    ''' get-file-info for a file as the page knows it (name, size, lastModified), by the id the
    ''' page builds from them.
    ''' </summary>
    Private Function GetFileInfo(file As JToken) As JToken
        Dim id = $"0-0-0-{Utils.MD5(file.Value(Of String)("name") & file.Value(Of Long)("size"), 32)}-{file.Value(Of Long)("lastModified")}"
        Dim answer = m_fixture.Invoke("get-file-info", New With {.file_id = id})
        Assert.Equal("response-get-file-info", answer.Value(Of String)("action"))
        Return If(answer("data")("info").Type = JTokenType.Null, Nothing, answer("data")("info"))
    End Function

    ''' <summary>
    ''' Starts a timer on the UI thread that, inside the modal loop of the open-file dialog frmMain
    ''' shows next (Mono's managed one), types the file's path as its name and presses Open.
    ''' </summary>
    Private Sub ChooseInOpenDialog(file As String)
        m_fixture.Form.Invoke(Sub()
                                  Dim timer As New Timer With {.Interval = 200}
                                  AddHandler timer.Tick, Sub()
                                                             Dim dialog = Application.OpenForms.OfType(Of Form)().FirstOrDefault(
                                                                 Function(f) f.Controls.OfType(Of Button)().Any(Function(b) b.Text = "Open"))
                                                             If dialog Is Nothing Then Return
                                                             timer.Dispose()
                                                             dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                                             dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                                         End Sub
                                  timer.Start()
                              End Sub)
    End Sub
End Class
