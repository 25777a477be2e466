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
    Private ReadOnly m_opened As String

    Public Sub New()
        ' An xdg-open first on PATH records what it was asked to open: no test starts a browser.
        Dim bin = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "quabedor-tests-" & Guid.NewGuid().ToString("N"))).FullName
        m_opened = IO.Path.Combine(bin, "opened.txt")
        IO.File.WriteAllText(IO.Path.Combine(bin, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$1"" >> '{m_opened}'{vbLf}")
        Process.Start("chmod", $"+x '{bin}/xdg-open'").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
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
    ''' What xdg-open was asked to open so far, one line each (waits up to 5 s for the first).
    ''' </summary>
    Public Function Opened() As String
        For i = 1 To 50
            If IO.File.Exists(m_opened) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return If(IO.File.Exists(m_opened), IO.File.ReadAllText(m_opened), "")
    End Function

    ''' <summary>
    ''' Calls AppObject.invokeApp through the browser the way the page does, and returns the
    ''' envelope frmMain answers with ({action: "response-...", data}). Like the page's calls, it
    ''' runs with no synchronization context: the test's would hold WebClient's events back.
    ''' </summary>
    Public Function Invoke(action As String, Optional data As Object = Nothing) As JObject
        Dim json = Utils.SerializeObjectToJsonString(New With {.action = action, .data = data})
        Dim context = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Try
            Return JObject.Parse(CStr(m_browser.CallRegisteredMethod("AppObject", "invokeApp", json)))
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try
    End Function
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
