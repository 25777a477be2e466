' Tracks file downloads described by a JSON-like task object and keeps one instance per task id in
' a shared registry so other code can find it again. A caller builds an instance from the task
' object, registers it with AddTask, then calls Start. Start downloads the task's url into the
' configured output folder under the task's filename. Each state change rebuilds a status snapshot
' and raises OnStateChanged, and Query returns the latest snapshot; Stop cancels the transfer that
' Start began.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities
Public Class DownloadManager
    ''' <summary>
    ''' Shared by every instance and keyed by task id; an id maps to at most one manager, the most
    ''' recently added.
    ''' </summary>
    Private Shared m_dict As Dictionary(Of String, DownloadManager) = New Dictionary(Of String, DownloadManager)
    Public Shared Function GetTask(ByVal taskId As String) As DownloadManager
        If m_dict.ContainsKey(taskId) Then
            Return m_dict(taskId)
        Else
            Return Nothing
        End If
    End Function

    Private m_task_id As String = String.Empty
    Private m_task_obj As Object = Nothing
    Private m_status As Object = Nothing
    Private m_http As EasyHttp = Nothing

    Public Event OnStateChanged(sender As DownloadManager, e As Object)

    Public Sub New(taskObj As Object)
        m_task_obj = taskObj
        ' The id is read from the "task_id" key of the task object and falls back to an empty
        ' string when the key is absent.
        m_task_id = Utils.GetJsonValueFromKey(m_task_obj, "task_id", "")
    End Sub

    ''' <summary>
    ''' An existing id is overwritten instead of added, so registering the same id twice never
    ''' throws and the newer manager wins.
    ''' </summary>
    Public Shared Sub AddTask(ByVal taskId As String, ByVal task As DownloadManager)
        If (m_dict.ContainsKey(taskId)) Then
            m_dict(taskId) = task
        Else
            m_dict.Add(taskId, task)
        End If
    End Sub

    ''' <summary>
    ''' A fresh anonymous snapshot is built on every change, so an object returned earlier by Query
    ''' keeps its old values. The event carries Nothing as its argument, so handlers must call Query
    ''' to read the state. The file path is only filled in on the Finished state.
    ''' </summary>
    Private Sub UpdateStatus(state As ZenvitorPDFUtils.EnumState, Optional progress As Integer = 0, Optional file As String = Nothing)
        m_status = New With {
            .task_id = m_task_id,
            .state = state,
            .state_desc = state.ToString(),
            .progress = progress,
            .file = file
        }
        RaiseEvent OnStateChanged(Me, Nothing)
    End Sub

    Private Sub OnProgress(ByVal sender As Object, e As ZenvitorPDFUtils.Processors.ProgressEventArgs)
        UpdateStatus(ZenvitorPDFUtils.EnumState.Progress, e.Progress)
    End Sub

    ''' <summary>
    ''' Both paths are made absolute first, which collapses ".." segments before comparing; an empty
    ''' folder means the current directory. The trailing separator stops a sibling such as
    ''' "C:\out2\a.pdf" from matching the base "C:\out". The comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal path As String) As Boolean
        Dim baseFull As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        Dim fullPath As String = System.IO.Path.GetFullPath(path)
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) AndAlso Not baseFull.EndsWith(System.IO.Path.AltDirectorySeparatorChar.ToString()) Then
            baseFull &= System.IO.Path.DirectorySeparatorChar
        End If
        Return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub OnDebug(ByVal sender As Object, e As Object)

    End Sub

    Public Sub Start()
        Try
            ' The Start state is reported before any checks, so an empty url or filename leaves
            ' the status at Start with no further event.
            UpdateStatus(ZenvitorPDFUtils.EnumState.Start)
            Dim url As Object = Utils.GetJsonValueFromKey(m_task_obj, "url", "")
            Dim filename As Object = Utils.GetJsonValueFromKey(m_task_obj, "filename", "")
            ' If filename is rooted, Combine returns it unchanged, and the containment check below
            ' then rejects it.
            Dim targetFile As String = System.IO.Path.Combine(Config.OutputFolder, filename)
            If Not String.IsNullOrEmpty(url) AndAlso Not String.IsNullOrEmpty(filename) Then
                If Not IsInsideFolder(Config.OutputFolder, targetFile) Then
                    ' A target that resolves outside the output folder ends as Failed with
                    ' progress 100, and no request is made.
                    UpdateStatus(ZenvitorPDFUtils.EnumState.Failed, 100)
                    Return
                End If
                m_http = New Zenvitor.CommUtilities.EasyHttp()
                ' The first callback forwards the percentage as Progress. The second one reports
                ' Finished with the saved file name, or Failed when the transfer ended with an
                ' error.
                m_http.DownloadFileAsync(url, Sub(ss, ee)
                                                  UpdateStatus(ZenvitorPDFUtils.EnumState.Progress, ee.ProgressPercentage)
                                              End Sub, Sub(ss, ee)
                                                           If (ee.Error Is Nothing) Then
                                                               UpdateStatus(ZenvitorPDFUtils.EnumState.Finished, 100, ee.FileName)
                                                           Else
                                                               UpdateStatus(ZenvitorPDFUtils.EnumState.Failed, 100)
                                                           End If
                                                       End Sub, False, targetFile, False, Nothing)
            End If
        Catch ex As Exception
            ' Exceptions are only logged, and the status stays at whatever was last reported.
            Logger.Log.e(ex)
        End Try
    End Sub

    Public Sub [Stop]()
        Try
            ' When Start never created the HTTP helper, this call throws a NullReferenceException
            ' that is swallowed, so calling Stop first does nothing.
            m_http.CancelDownload()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing until Start has reported its first state.
    ''' </summary>
    Public Function Query() As Object
        Return m_status
    End Function
End Class
