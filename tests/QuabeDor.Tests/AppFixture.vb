Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities

''' <summary>
''' Builds frmMain once, as My.MyApplication does, on a thread of its own that runs a message loop,
''' so every test runs behind its licence and account checks and frmMain's Invoke calls work. The
''' form is never shown (no chromium starts) and never closed (its OnClosing ends the process).
''' </summary>
Public Class AppFixture
    Private m_form As frmMain = Nothing
    Private m_browser As CefSharp.WinForms.ChromiumWebBrowser = Nothing

    Public Sub New()
        ' xdg-open hands web pages (F1's help page) to $BROWSER: no test opens a real browser.
        Environment.SetEnvironmentVariable("BROWSER", "echo")
        Dim ready As New Threading.ManualResetEvent(False)
        Dim ui As New Threading.Thread(Sub()
                                           m_form = New frmMain()
                                           m_browser = m_form.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser)().First()
                                           ready.Set()
                                           Application.Run()
                                       End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.WaitOne()
    End Sub

    Public ReadOnly Property Form As frmMain
        Get
            Return m_form
        End Get
    End Property

    Public ReadOnly Property Browser As CefSharp.WinForms.ChromiumWebBrowser
        Get
            Return m_browser
        End Get
    End Property

    ''' <summary>
    ''' Calls AppObject.invokeApp through the browser the way the page does, and returns the
    ''' envelope frmMain answers with ({action: "response-...", data}).
    ''' </summary>
    Public Function Invoke(action As String, Optional data As Object = Nothing) As JObject
        Dim json = Utils.SerializeObjectToJsonString(New With {.action = action, .data = data})
        Return JObject.Parse(CStr(m_browser.CallRegisteredMethod("AppObject", "invokeApp", json)))
    End Function
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
