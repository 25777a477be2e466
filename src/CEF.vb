' Provides CefSharp handler classes for a ChromiumWebBrowser host. AppObject carries strings both
' ways: invokeApp hands a string to an application callback and returns the answer as text, and
' invokeJs calls the page's InvokeJs function. MenuHandler empties every context menu but still
' acts on a few command ids. The dialog, drag and keyboard handlers get delegates through their
' constructors and defer the file choice, the decision on dropped file names and the F1 key-up to
' them.
Imports CefSharp
Imports CefSharp.WinForms
Imports Zenvitor.CommUtilities

Public Class CEF

    Public Class AppObject

        Public Sub New(browser As ChromiumWebBrowser, callback As InvokeAppCallback)
            m_browser = browser
            m_callback = callback
        End Sub
        ''' <summary>
        ''' The callback receives this AppObject as sender, giving it access to invokeJs.
        ''' </summary>
        Delegate Function InvokeAppCallback(sender As AppObject, ByVal e As String) As Object
        Dim m_callback As InvokeAppCallback = Nothing
        Dim m_browser As ChromiumWebBrowser = Nothing

        Public Function invokeApp(ByVal obj As String) As String
            ' When m_browser is Nothing the null-conditional yields Nothing, which the condition
            ' treats as False, so the method returns an empty string.
            If m_browser?.IsBrowserInitialized AndAlso m_callback IsNot Nothing Then
                Dim ret = m_callback(Me, obj)
                ' A string result is returned unchanged; any other result, Nothing included, goes
                ' through the JSON serializer.
                If Not TypeOf (ret) Is String Then
                    Return Utils.SerializeObjectToJsonString(ret)
                Else
                    Return ret.ToString
                End If
            End If
            Return ""
        End Function

        Public Sub invokeJs(ByVal obj As Object)
            If m_browser?.IsBrowserInitialized Then
                ' Non-string objects are serialized to JSON first, so InvokeJs always receives a
                ' single string argument.
                Dim str As String = If(TypeOf obj Is String, obj, Utils.SerializeObjectToJsonString(obj))
                ' ExecuteScriptAsync escapes its string arguments itself.
                m_browser?.ExecuteScriptAsync("InvokeJs", str)
            End If
        End Sub
    End Class 'AppObject

    Public Class MenuHandler
        Implements IContextMenuHandler

        Public Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel) Implements IContextMenuHandler.OnBeforeContextMenu
            Try
                ' Clearing the model leaves the context menu with no items; any failure while
                ' clearing is ignored.
                model.Clear()
            Catch ex As Exception

            End Try

        End Sub

        Public Sub OnContextMenuDismissed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame) Implements IContextMenuHandler.OnContextMenuDismissed

        End Sub

        ''' <summary>
        ''' The result is always False, so CEF's default handling still runs for every command,
        ''' including the ones acted on here.
        ''' </summary>
        Public Function OnContextMenuCommand(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, commandId As CefMenuCommand, eventFlags As CefEventFlags) As Boolean Implements IContextMenuHandler.OnContextMenuCommand
            Try
                Select Case commandId
                    Case CefMenuCommand.Reload
                        browser.Reload()
                    Case CefMenuCommand.ReloadNoCache
                        browser.Reload(True)
                    Case CefMenuCommand.Copy
                        Try
                            ' Prefers LinkUrl, then PageUrl, and uses UnfilteredLinkUrl only when
                            ' both are empty; a clipboard failure is swallowed.
                            Dim linkUrl As String = parameters.UnfilteredLinkUrl
                            If Not String.IsNullOrEmpty(parameters.LinkUrl) Then
                                linkUrl = parameters.LinkUrl
                            ElseIf Not String.IsNullOrEmpty(parameters.PageUrl) Then
                                linkUrl = parameters.PageUrl
                            End If
                            Clipboard.SetText(linkUrl)
                        Catch ex As Exception
                        End Try
                    Case CefMenuCommand.ShowDevTools
                        CefSharp.WebBrowserExtensions.ShowDevTools(browser)
                    ' The first two spell-check suggestion ids open the log file and the user
                    ' application data path.
                    Case CefMenuCommand.SpellCheckSuggestion0
                        Zenvitor.CommUtilities.Utils.OpenFile(Config.LogFile)
                    Case CefMenuCommand.SpellCheckSuggestion1
                        Zenvitor.CommUtilities.Utils.OpenFile(Zenvitor.CommUtilities.Config.UserAppDataPath)

                End Select
            Catch ex As Exception
            End Try

            Return False
        End Function

        Public Function RunContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel, callback As IRunContextMenuCallback) As Boolean Implements IContextMenuHandler.RunContextMenu
            ' False lets CEF display the menu itself, which is empty after OnBeforeContextMenu.
            Return False
        End Function
    End Class 'MenuHandler

    Public Class DialogHandler
        Implements IDialogHandler

        Delegate Function FileDialogCallback(acceptFilters As List(Of String), multiselect As Boolean) As List(Of String)
        Private m_callback As FileDialogCallback = Nothing

        Sub New(callback As FileDialogCallback)
            m_callback = callback
        End Sub

        Function OnFileDialog(browserControl As IWebBrowser, browser As IBrowser, mode As CefFileDialogMode, title As String, defaultFilePath As String, acceptFilters As List(Of String), selectedAcceptFilter As Integer, callback As IFileDialogCallback) As Boolean Implements IDialogHandler.OnFileDialog
            ' Masking with &HFF drops flag bits above the low byte of mode, so such flags do not
            ' stop the OpenMultiple comparison from matching.
            Dim files = m_callback(acceptFilters, (mode And &HFF) = CefFileDialogMode.OpenMultiple)
            If files IsNot Nothing AndAlso files.Count > 0 Then
                ' A non-empty list is accepted; a Nothing or empty list cancels. Returning True in
                ' both cases tells CEF the dialog was handled here, so no built-in dialog opens.
                callback.Continue(selectedAcceptFilter, files)
            Else
                callback.Cancel()
            End If
            Return True
        End Function

    End Class

    Public Class DragDropHandler
        Implements IDragHandler

        Delegate Function DragDropCallback(dropFiles As IList(Of String)) As Boolean
        Private m_callback As DragDropCallback = Nothing

        Public Sub New(callback As DragDropCallback)
            m_callback = callback
        End Sub

        Public Sub OnDraggableRegionsChanged(chromiumWebBrowser As IWebBrowser, browser As IBrowser, regions As IList(Of DraggableRegion)) Implements IDragHandler.OnDraggableRegionsChanged

        End Sub

        Public Function OnDragEnter(chromiumWebBrowser As IWebBrowser, browser As IBrowser, dragData As IDragData, mask As DragOperationsMask) As Boolean Implements IDragHandler.OnDragEnter
            ' The callback is consulted only when the allowed operations are exactly Copy, Link
            ' and Move together; any other mask, or a missing callback, gives False and default
            ' drag handling.
            If Not ((mask = (DragOperationsMask.Copy Or DragOperationsMask.Link Or DragOperationsMask.Move)) AndAlso m_callback IsNot Nothing) Then Return False
            ' Under CEF's contract a True answer cancels the drag, so the callback decides from
            ' the file names whether the drop may proceed.
            Return m_callback(dragData.FileNames)
        End Function

    End Class 'DragDropHandler

    Public Class KeyboardHandler
        Implements IKeyboardHandler

        Private m_callback As Func(Of Boolean) = Nothing
        Public Sub New(callback As Func(Of Boolean))
            m_callback = callback
        End Sub 'New

        Public Function OnPreKeyEvent(browserControl As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean Implements IKeyboardHandler.OnPreKeyEvent
            ' Pre-key events are never consumed, so every key reaches the page.
            Return False
        End Function

        Public Function OnKeyEvent(browserControl As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean Implements IKeyboardHandler.OnKeyEvent
            ' Only an F1 key-up is passed to the callback, and its result decides whether the
            ' event counts as handled; all other keys return False.
            If type = KeyType.KeyUp AndAlso windowsKeyCode = Keys.F1 Then
                Return m_callback()
            End If
            Return False
        End Function

    End Class

End Class
