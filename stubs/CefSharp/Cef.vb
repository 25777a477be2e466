' A stand-in for CefSharp (Chromium embedded in Windows Forms), which is not served by NuGet and
' runs only on Windows. It keeps just the members that src/ uses; the page itself is handed on to
' Debian's chromium by WinForms.ChromiumWebBrowser (ChromiumWebBrowser.vb).

Namespace CefSharp

    ''' <summary>
    ''' Global start-up of the browser. Nothing needs starting here: each ChromiumWebBrowser serves
    ''' its page and starts chromium itself.
    ''' </summary>
    Public NotInheritable Class Cef
        Private Shared m_initialized As Boolean = False

        Public Shared ReadOnly Property IsInitialized As Boolean
            Get
                Return m_initialized
            End Get
        End Property

        ''' <summary>
        ''' Keeps nothing of the settings: chromium gets the stand-in's own fixed switches.
        ''' </summary>
        Public Shared Function Initialize(settings As CefSettings) As Boolean
            m_initialized = True
            Return True
        End Function

        Public Shared Sub EnableHighDPISupport()
        End Sub
    End Class

    Public Class CefSettings
        Public ReadOnly Property CefCommandLineArgs As New Dictionary(Of String, String)
        Public Property MultiThreadedMessageLoop As Boolean = True
    End Class

    Public Class JavascriptResponse
        Public Property Result As Object
    End Class

    Public Module WebBrowserExtensions

        ''' <summary>
        ''' Evaluates nothing in the page: the script is taken as the name of a bound object, and
        ''' the Result is that object when one is registered under that name, else Nothing.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function EvaluateScriptAsync(browser As IWebBrowser, script As String) As Threading.Tasks.Task(Of JavascriptResponse)
            Dim result = TryCast(browser, WinForms.ChromiumWebBrowser)?.GetRegisteredObject(script)
            Return Threading.Tasks.Task.FromResult(New JavascriptResponse With {.Result = result})
        End Function

        ''' <summary>
        ''' Queues location.reload() for the page.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Sub Reload(browser As IWebBrowser)
            TryCast(browser, IBrowser)?.Reload()
        End Sub

        ''' <summary>
        ''' No developer tools here.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Sub ShowDevTools(browser As IBrowser)
        End Sub

        <Runtime.CompilerServices.Extension>
        Public Sub CloseDevTools(browser As IWebBrowser)
        End Sub
    End Module

    Public Interface IWebBrowser
    End Interface

    Public Interface IBrowser
        Sub Reload(Optional ignoreCache As Boolean = False)
    End Interface

    Public Interface IFrame
    End Interface

    Public Interface IContextMenuHandler
        Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel)
        Function OnContextMenuCommand(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, commandId As CefMenuCommand, eventFlags As CefEventFlags) As Boolean
        Sub OnContextMenuDismissed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame)
        Function RunContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel, callback As IRunContextMenuCallback) As Boolean
    End Interface

    Public Interface IContextMenuParams
        ReadOnly Property LinkUrl As String
        ReadOnly Property UnfilteredLinkUrl As String
        ReadOnly Property PageUrl As String
    End Interface

    Public Interface IMenuModel
        Function Clear() As Boolean
    End Interface

    Public Interface IRunContextMenuCallback
    End Interface

    Public Enum CefMenuCommand
        Reload = 102
        ReloadNoCache = 103
        Copy = 113
        SpellCheckSuggestion0 = 200
        SpellCheckSuggestion1 = 201
        ShowDevTools = 26500
    End Enum

    <Flags>
    Public Enum CefEventFlags
        None = 0
    End Enum

    Public Interface IDialogHandler
        Function OnFileDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, mode As CefFileDialogMode, title As String, defaultFilePath As String, acceptFilters As List(Of String), selectedAcceptFilter As Integer, callback As IFileDialogCallback) As Boolean
    End Interface

    Public Enum CefFileDialogMode
        Open = 0
        OpenMultiple = 1
    End Enum

    Public Interface IFileDialogCallback
        Sub [Continue](selectedAcceptFilter As Integer, filePaths As List(Of String))
        Sub Cancel()
    End Interface

    Public Interface IDragHandler
        Function OnDragEnter(chromiumWebBrowser As IWebBrowser, browser As IBrowser, dragData As IDragData, mask As DragOperationsMask) As Boolean
        Sub OnDraggableRegionsChanged(chromiumWebBrowser As IWebBrowser, browser As IBrowser, regions As IList(Of DraggableRegion))
    End Interface

    Public Interface IDragData
        ReadOnly Property FileNames As IList(Of String)
    End Interface

    Public Structure DraggableRegion
        Public Draggable As Boolean
    End Structure

    <Flags>
    Public Enum DragOperationsMask
        None = 0
        Copy = 1
        Link = 2
        Move = 16
    End Enum

    Public Interface IKeyboardHandler
        Function OnPreKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean
        Function OnKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean
    End Interface

    Public Enum KeyType
        RawKeyDown = 0
        KeyDown = 1
        KeyUp = 2
        [Char] = 3
    End Enum

End Namespace
