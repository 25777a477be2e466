' Runs one document-processing task per instance. The constructor parses a task object into Args
' and records its id. Start sets an initial state and hands StartAsync to a worker thread.
' StartAsync checks the input files, picks a processor by action type, and receives that
' processor's progress, debug and tracking callbacks back into this object. All observable status
' lives in m_status, written through UpdateDict under mutex_status and read as a JSON
' round-tripped copy through Query. A shared dictionary maps task ids to instances, and the shared
' constructor installs the callback that supplies client identity to the cloud conversion
' processor.
Imports System.Collections.Generic
Imports ZenvitorPDFUtils
Imports ZenvitorPDFUtils.Processors
Imports Zenvitor.CommUtilities
Imports System.Threading
Imports System.Linq
Imports System.Web

''' <summary>
''' One instance per task. Callers normally construct it, register it with AddTask, call Start, poll
''' Query or listen to OnStateChanged, and may call Stop.
''' </summary>
Public Class TaskManager
#Region "Static"
    ''' <summary>
    ''' Shared registry keyed by task id. AddTask inserts or replaces, so a second task with the
    ''' same id hides the first. GetTask returns Nothing for an unknown id instead of throwing.
    ''' </summary>
    Private Shared ReadOnly m_dict As New Dictionary(Of String, TaskManager)

    ''' <summary>
    ''' Runs once, before TaskManager is first used. It assigns a delegate that the cloud converter
    ''' calls whenever it needs a ClientInfo, so the identity token and activation flag are read at
    ''' each call rather than captured here.
    ''' </summary>
    Shared Sub New()
        processors.CloudPDFConvert.GetClientInfo = Function(ByVal specialID As Boolean) As processors.CloudPDFConvert.ClientInfo
                                                       Dim idToken = PassportHelper.UserIdentityToken
                                                       Dim obj As processors.CloudPDFConvert.ClientInfo
                                                       ' The API-token identity is used when the caller
                                                       ' asks for the special id, or when there is no user
                                                       ' token but the passport reports activation.
                                                       ' Example: an empty token with IsActivated = True
                                                       ' and specialID = False takes this branch. An empty
                                                       ' token with IsActivated = False takes the Else
                                                       ' branch and sends the empty token.
                                                       If specialID OrElse (String.IsNullOrEmpty(idToken) AndAlso PassportHelper.IsActivated) Then

                                                           ' In this branch activation is reported as True and
                                                           ' the token is flagged as an API token, whatever the
                                                           ' user's real state is.
                                                           obj = New processors.CloudPDFConvert.ClientInfo With {
                                                                .brand = Application.CompanyName,
                                                                .appName = Zenvitor.CommUtilities.CommInfo.AppInfo.Name,
                                                                .appLangCode = Zenvitor.CommUtilities.CommInfo.AppInfo.LanguageCode,
                                                                .appVersion = Zenvitor.CommUtilities.CommInfo.AppInfo.Version,
                                                                .osGuid = Zenvitor.CommUtilities.HardwareInfo.FingerPrint(),
                                                                .idToken = "<API_ID_TOKEN>",
                                                                .isActivated = True,
                                                                .isApiToken = True
                                                            }
                                                       Else
                                                           ' The brand, app, language, version and hardware
                                                           ' fields match the other branch. Only idToken,
                                                           ' isActivated and isApiToken differ, and here they
                                                           ' come from the current user.
                                                           obj = New processors.CloudPDFConvert.ClientInfo With {
                                                               .brand = Application.CompanyName,
                                                               .appName = Zenvitor.CommUtilities.CommInfo.AppInfo.Name,
                                                               .appLangCode = Zenvitor.CommUtilities.CommInfo.AppInfo.LanguageCode,
                                                               .appVersion = Zenvitor.CommUtilities.CommInfo.AppInfo.Version,
                                                               .osGuid = Zenvitor.CommUtilities.HardwareInfo.FingerPrint(),
                                                               .idToken = idToken,
                                                               .isActivated = PassportHelper.IsActivated,
                                                               .isApiToken = False
                                                           }
                                                       End If

                                                       Return obj
                                                   End Function
    End Sub

    ''' <summary>
    ''' ContainsKey guards the lookup, so an unregistered id yields Nothing rather than a
    ''' KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetTask(ByVal taskId As String) As TaskManager
        If m_dict.ContainsKey(taskId) Then
            Return m_dict.Item(taskId)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Members"
    ''' <summary>
    ''' Guards m_status. UpdateDict and Query hold it, and UpdateStatus holds it while checking for
    ''' a stored success state.
    ''' </summary>
    Private ReadOnly mutex_status As New Object()

    ''' <summary>
    ''' Raised at the end of every UpdateStatus call, on the thread that made that call. That thread
    ''' is the caller of Start for the initial state and the worker thread for progress and final
    ''' states. The e argument is always Nothing, so handlers read the details through Query.
    ''' </summary>
    Public Event OnStateChanged(sender As TaskManager, e As Object)

    ''' <summary>
    ''' The raw task object given to the constructor. It is used only to build Args.
    ''' </summary>
    Private ReadOnly m_task_obj As Object = Nothing
    Public Property Args As Args = Nothing

    ''' <summary>
    ''' Holds "task_id", "state", "state_desc" and "progress". On completion it also holds either
    ''' "files" or "exception". Keys are strings even though the type allows any object.
    ''' </summary>
    ReadOnly m_status As New Dictionary(Of Object, Object)
    ''' <summary>
    ''' Filled by CheckInputFiles in StartAsync. Each entry carries its own State, which decides
    ''' whether the task may proceed.
    ''' </summary>
    Dim m_input_files As List(Of FileMetaInfo) = Nothing
    ''' <summary>
    ''' The worker created by Start. Stop looks at it to decide whether there is anything to abort.
    ''' </summary>
    Dim m_thread As Thread = Nothing

#End Region

    ''' <summary>
    ''' The log marker is recorded before Args is parsed. The task id stored in the status is
    ''' whatever Args.Parse extracted from the task object.
    ''' </summary>
    Public Sub New(taskObj As Object)
        m_task_obj = taskObj

        AppendLogsData("client_task_new_1")

        Me.Args = QuabeDor.Args.Parse(m_task_obj)
        UpdateDict("task_id", Me.Args.TaskID)
    End Sub

#Region "Appenders"
    ''' <summary>
    ''' Insert or overwrite. Unlike m_status updates, no lock is taken here.
    ''' </summary>
    Public Shared Sub AddTask(ByVal taskId As String, ByVal task As TaskManager)
        If (m_dict.ContainsKey(taskId)) Then
            m_dict(taskId) = task
        Else
            m_dict.Add(taskId, task)
        End If
    End Sub

    ''' <summary>
    ''' Every debug payload from OnDebug is kept here for the instance's lifetime. Nothing else in
    ''' this class reads it.
    ''' </summary>
    Private ReadOnly m_debugs As New List(Of Object)

    ''' <summary>
    ''' Maps a marker name to a UTC timestamp. Recording a name again overwrites its earlier time.
    ''' The whole set is handed to each processor through CopyLogsData.
    ''' </summary>
    Private ReadOnly m_logs_data As New Dictionary(Of String, Long)
    Private Sub AppendLogsData(name As String)
        m_logs_data(name) = Utils.GetTimestamp(DateTime.UtcNow, False)
    End Sub
    ''' <summary>
    ''' Called before Convert in every dispatch branch. The options therefore carry the markers
    ''' recorded so far: the constructor's, Start's and client_task_ini_3.
    ''' </summary>
    Private Sub CopyLogsData(ByVal options As BaseOptions)
        options.CopyLogs(Me.m_logs_data)
    End Sub
#End Region

#Region "Updaters"
    ''' <summary>
    ''' Inserts or overwrites one key while holding mutex_status, so callers on any thread need not
    ''' hold the lock themselves.
    ''' </summary>
    Private Sub UpdateDict(key As String, val As Object)
        SyncLock mutex_status
            If (m_status.ContainsKey(key)) Then
                m_status.Item(key) = val
            Else
                m_status.Add(key, val)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Once "success" is stored, later calls return early. A stray progress callback or a later
    ''' Stop therefore cannot overwrite a finished task. Only the success state may report 100:
    ''' UpdateStatus(working, 100) stores 99. A negative progress leaves the stored value unchanged.
    ''' For example, UpdateStatus(failed, -1) keeps the last reported percentage.
    ''' </summary>
    Private Sub UpdateStatus(state As EnumState, Optional progress As Integer = 0)
        ' The outer check skips the lock before any state exists. The check is repeated inside the
        ' lock before the stored value is compared.
        If m_status.ContainsKey("state") Then
            SyncLock mutex_status
                If m_status.ContainsKey("state") Then
                    If m_status.Item("state") = EnumState.success Then
                        Return
                    End If
                End If
            End SyncLock
        End If

        ' Capping at 99 means a reader who sees 100 can rely on the task having succeeded.
        If state <> EnumState.success Then
            If progress = 100 Then
                progress = 99
            End If
        End If

        ' Each key is written under its own lock acquisition. A Query that runs between these
        ' calls can see the new state with the previous progress.
        UpdateDict("state", state)
        UpdateDict("state_desc", state.ToString)

        ' StartAsync's Finally passes -1 for every non-success outcome, so the percentage last
        ' reported by the processor is kept.
        If progress >= 0 Then
            UpdateDict("progress", progress)
        End If
        ' Raised after the lock is released, so handlers can call Query without blocking on
        ' mutex_status.
        RaiseEvent OnStateChanged(Me, Nothing)
    End Sub


    ''' <summary>
    ''' Every processor progress report is published as the working state. The 99 cap in
    ''' UpdateStatus keeps a processor's 100 from looking like completion.
    ''' </summary>
    Private Sub OnProgress(sender As Object, e As ProgressEventArgs)
        UpdateStatus(EnumState.working, e.Progress)
    End Sub
    ''' <summary>
    ''' Records the payload and logs it. A Nothing payload produces a log line with just the prefix.
    ''' </summary>
    Private Sub OnDebug(ByVal sender As Object, ByVal e As Object)
        m_debugs.Add(e)
        Logger.Log.i("Verbose: " & If(e IsNot Nothing, e.ToString(), Nothing))
    End Sub
    ''' <summary>
    ''' Enriches the caller's dictionary in place with time, isvip, hardware_id and uid, then sends
    ''' every pair as a query string in one GET request. Nothing or an empty dictionary sends
    ''' nothing. Failures are swallowed, so tracking never affects the task's outcome.
    ''' </summary>
    Public Sub OnTrack(sender As Object, data As Dictionary(Of String, String))
        If data IsNot Nothing AndAlso data.Count > 0 Then
            ' Milliseconds since the Unix epoch in UTC, rounded to a whole number. The value is
            ' stored in a string-valued dictionary through VB's implicit conversion.
            Dim ts1 As Double = Math.Round((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds)

            data("time") = ts1
            data("isvip") = IIf(PassportHelper.IsActivated, "true", "false")
            data("hardware_id") = Zenvitor.CommUtilities.Utils.GetOSGUID()
            Dim uid = "-1"
            ' A missing "user" entry, a missing "id" key or any other error while reading the id
            ' falls back to "-1". An empty id also becomes "-1" below.
            Try
                uid = PassportHelper.ToDictionary("user")("id")
            Catch ex As Exception
                uid = "-1"
            End Try
            data("uid") = IIf(String.IsNullOrEmpty(uid), "-1", uid)
            ' Each pair becomes "&key=value" in the dictionary's enumeration order, with only the
            ' value URL-encoded. Example: {"a":"x y","b":"1"} gives "&a=x+y&b=1". The leading "&"
            ' lets the result follow the fixed APIVersion parameter.
            Dim dataPara = data.Aggregate("", Function(current, pair) current + "&" + pair.Key & "=" & HttpUtility.UrlEncode(pair.Value))
            ' The response body is discarded, and any network or HTTP error is ignored.
            Try
                Dim web As New Net.WebClient
                web.DownloadString($"https://tracking.example/logstores/206/track?APIVersion=0.6.0{dataPara}")
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends internal messages down the same path as processor debug output, so they are both
    ''' stored in m_debugs and logged.
    ''' </summary>
    Private Sub LogDebug(ByVal e As Object)
        OnDebug(Me, e)
    End Sub

    ''' <summary>
    ''' Returns every input, in the original order, with its State filled in where the file type is
    ''' recognized. A file of type none keeps whatever State it arrived with. If checking a file
    ''' throws, the error is logged and the file is still returned with its State as it was at that
    ''' point. Status is set to checking with progress 0 before the loop.
    ''' </summary>
    Private Function CheckInputFiles(ByVal Inputs() As FileMetaInfo) As Generic.List(Of FileMetaInfo)
        UpdateStatus(EnumState.checking, 0)

        Dim files As New List(Of FileMetaInfo)
        For Each m As FileMetaInfo In Inputs
            Try
                If (FileInfo.GetFileType(m.FileName) <> EnumFileType.none) Then
                    ' The state comes from checking the file with its own password. Only files
                    ' that come back as success go on to the size rule below.
                    m.State = FileInfo.CheckFileState(m.FileName, m.Password, m.Exception)
                    If m.State = EnumState.success Then
                        ' With an expired passport, compression is limited to files of at most 1
                        ' MiB (1,048,576 bytes). A 1,048,577-byte file becomes cmp_too_large. A
                        ' file of exactly 1,048,576 bytes passes.
                        If PassportHelper.IsExpired AndAlso Actions.GetActionType(Me.Args.Action) = Actions.enumActionType.CompressPDF Then
                            If New IO.FileInfo(m.FileName).Length > 1024 * 1024 * 1 Then
                                m.State = EnumState.cmp_too_large
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Logger.Log.e(ex)
            End Try

            files.Add(m)
        Next
        Return files
    End Function

    ''' <summary>
    ''' Publishes the first state synchronously, then starts the worker and returns at once. For
    ''' ProtectPDF and UnlockPDF with an expired passport, it publishes cmp_too_large and returns
    ''' without creating a thread. In that case m_thread stays as it was and Stop finds nothing to
    ''' abort.
    ''' </summary>
    Public Sub Start()
        AppendLogsData("client_task_begin_2")
        Select Case Actions.GetActionType(Me.Args.Action)
            Case Actions.enumActionType.ProtectPDF
                If PassportHelper.IsExpired Then
                    UpdateStatus(EnumState.cmp_too_large, 0)
                    Return
                End If
                UpdateStatus(EnumState.checking, 0)
            Case Actions.enumActionType.UnlockPDF
                If PassportHelper.IsExpired Then
                    UpdateStatus(EnumState.cmp_too_large, 0)
                    Return
                End If
                UpdateStatus(EnumState.checking, 0)
            Case Else
                UpdateStatus(EnumState.checking, 0)
        End Select

        ' A new thread is created on each call, and m_thread always points at the most recent one.
        m_thread = New Thread(AddressOf StartAsync)
        m_thread.Start()
    End Sub

    ''' <summary>
    ''' The worker body. It first copies app language, purchase links, activation and ads settings
    ''' into Settings. It then checks, in order, the action type, whether any inputs exist, and
    ''' whether every file is valid. It runs the matching processor and, in Finally, publishes the
    ''' final state together with either the output files or the exception.
    ''' </summary>
    Public Sub StartAsync()

        Settings.AppLanguageCode = Zenvitor.CommUtilities.CommInfo.AppInfo.LanguageCode
        Settings.AppPurchaseUrl = Config.GetPurchaseShortUrl()
        Settings.AppCouponPurchaseUrl = Config.GetCouponPurchaseShortUrl()

        Settings.AppActivated = PassportHelper.IsActivated

        ' The brand is compared in lower case, so the match ignores case. Only this brand turns
        ' the ads page off. Otherwise the setting is left as it was.
        If (Zenvitor.CommUtilities.CommInfo.AppInfo.Brand.ToLower() = "velredex") Then
            Settings.AppendAdsPage = False
        End If
        LogDebug($"AppActivated: {Settings.AppActivated}, AppLanguageCode: {Settings.AppLanguageCode}")
        Dim action_type = Actions.GetActionType(Me.Args.Action)

        ' If validation passes but no Case below matches the action type, this default result is
        ' what Finally publishes.
        Dim result = New ProcessResult
        Try
            ' The output folder always comes from configuration and replaces whatever Args held.
            Me.Args.OutputDir = Config.OutputFolder

            If (action_type <> Actions.enumActionType.none) Then
                If (Me.Args.Inputs IsNot Nothing AndAlso Me.Args.Inputs.Count > 0) Then

                    AppendLogsData("client_task_ini_3")

                    ' Counts every file whose State is not success. That includes files of
                    ' unrecognized type whose State CheckInputFiles never set.
                    Dim invalid_files = 0
                    m_input_files = CheckInputFiles(Me.Args.Inputs)
                    m_input_files.ForEach(Sub(item)
                                              If (item.State <> EnumState.success) Then
                                                  invalid_files += 1
                                              End If
                                          End Sub)

                    ' A single invalid file fails the whole task, and no file is processed.
                    If (invalid_files = 0) Then
                        UpdateStatus(EnumState.working, 0)

                        ' Every branch builds that processor's Options the same way: log markers,
                        ' the task's inputs, the output folder, GetArgs(Nothing) and the
                        ' configured priority. It then calls Convert with the same three
                        ' callbacks, so progress, debug and tracking all flow back into this
                        ' instance.
                        Select Case action_type
                            Case Actions.enumActionType.PdfToWord
                                Dim options As New ZenvitorPDFUtils.Processors.PdfToWord.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = Processors.PdfToWord.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PdfToPPT
                                Dim options As New processors.PdfToPPT.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = Processors.PdfToPPT.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PdfToExcel
                                Dim options As New processors.PdfToExcel.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = Processors.PdfToExcel.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PdfToHtml
                                Dim options As New processors.PdfToHtml.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = Processors.PdfToHtml.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PdfToText
                                Dim options As New processors.PdfToText.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.PdfToText.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PdfToImage
                                Dim options As New processors.PdfToImage.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = Processors.PdfToImage.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.MergePDF
                                Dim options As New processors.MergePDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.MergePDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.ImageToPDF
                                Dim options As New processors.ImageToPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.ImageToPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.SplitPDF
                                Dim options As New processors.SplitPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.SplitPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.CompressPDF
                                Dim options As New processors.CompressPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.CompressPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.UnlockPDF
                                Dim options As New processors.UnlockPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.UnlockPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.ProtectPDF
                                Dim options As New processors.ProtectPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.ProtectPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.RotatePDF
                                Dim options As New processors.RotatePDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.RotatePDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.WordToPdf
                                Dim options As New processors.WordToPdf.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.WordToPdf.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.PptToPDF
                                Dim options As New processors.PPTToPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.PPTToPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.ExcelToPDF
                                Dim options As New processors.ExcelToPDF.Options
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.ExcelToPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.WatermarkPDF
                                ' Watermark and stamp both use the StampPdf processor. The
                                ' ActionType set on the options is what tells them apart.
                                Dim options As New processors.StampPdf.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.ActionType = action_type
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.StampPdf.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.StampPDF
                                Dim options As New processors.StampPdf.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.ActionType = action_type
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.StampPdf.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.EditPDF
                                Dim options As New processors.EditPDF.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.EditPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.OCRPDFTxt
                                Dim options As New processors.OCR.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.OCR.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.OCRPDFPdf
                                ' Text OCR uses Processors.OCR, while this PDF OCR uses OCR2 from
                                ' the library's root namespace. Both are built the same way.
                                Dim options As New ZenvitorPDFUtils.OCR2.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = ZenvitorPDFUtils.OCR2.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.ExtractPDFResource
                                Dim options As New processors.ExtractPDFResource.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.ExtractPDFResource.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                            Case Actions.enumActionType.CadToPDF
                                Dim options As New processors.CadToPDF.Options()
                                Call CopyLogsData(options)
                                options.InputFiles = Me.Args.Inputs
                                options.OutputDir = Me.Args.OutputDir
                                options.Args = Me.Args.GetArgs(Nothing)
                                options.ConvertPriority = Config.ConvertPriority
                                result = processors.CadToPDF.Instance.Convert(options, New BaseProcessor.ProgressChangedDelegate(AddressOf OnProgress), New BaseProcessor.DebugDelegate(AddressOf OnDebug), New BaseProcessor.TrackDelegate(AddressOf OnTrack))
                        End Select
                    Else
                        ' The per-file states that caused this failure remain in m_input_files but
                        ' are not copied into m_status.
                        result.State = EnumState.failed_invalid_file
                        result.Exception = New Exception("The file is invalid, please check the input section for more details")
                    End If
                Else
                    ' Reached when Inputs is Nothing or empty.
                    result.State = EnumState.failed_invalid_file
                    result.Exception = New Exception("There is no input file in task json")
                End If
            Else
                ' Reached when the action name maps to no known action type.
                result.State = EnumState.failed_action_invalid
                result.Exception = New Exception("Please pass a valid task json file and make sure the action name is supported")
            End If

        Catch ex As Exception
            ' Any exception, including one thrown by a processor's Convert, becomes the generic
            ' failed state, with the exception kept for the status.
            result.State = EnumState.failed
            result.Exception = ex
            Logger.Log.e(ex)
        Finally
            ' Runs on every path. Success publishes 100. Any other state passes -1, so the last
            ' reported percentage stays.
            UpdateStatus(result.State, If(result.State = EnumState.success, 100, -1))
            If result.State = EnumState.success Then
                ' add count by action_type
                Select Case action_type
                    ' Only successful OCR runs are counted, under separate keys for text and PDF
                    ' output.
                    Case Actions.enumActionType.OCRPDFTxt : Config.IncRunTaskCount("ocr_txt")
                    Case Actions.enumActionType.OCRPDFPdf : Config.IncRunTaskCount("ocr_pdf")
                End Select

                If (result.OutputFiles.Count > 0) Then
                    ' Normalizes outputs to paths. A FileMetaInfo contributes its FileName, a
                    ' String is used as is, and anything else is dropped. Example: {FileMetaInfo
                    ' "a.pdf", "b.pdf", 5} gives {"a.pdf", "b.pdf"}.
                    Dim output_files = If(result.OutputFiles Is Nothing, Nothing, result.OutputFiles.Select(Of String)(Function(f)

                                                                                                                          If (TypeOf (f) Is FileMetaInfo) Then
                                                                                                                              Return DirectCast(f, FileMetaInfo).FileName
                                                                                                                          ElseIf (TypeOf (f) Is String) Then
                                                                                                                              Return f
                                                                                                                          End If
                                                                                                                          Return Nothing
                                                                                                                      End Function).Where(Function(f) f IsNot Nothing).ToArray())

                    ' When the task argument "return-id" is "1", each path is replaced by the
                    ' value FileManager.Add returns for it. The default "" keeps plain paths.
                    If (Me.Args.GetArg("return-id", "") = "1") Then
                        output_files = output_files?.Select(Function(f) FileManager.Add(f, FileManager.enumAddedBy.DragDrop)).ToArray()
                    End If

                    ' The "files" key is written only when the processor reported at least one
                    ' output.
                    UpdateDict("files", output_files)
                End If
            ElseIf (result.Exception IsNot Nothing) Then
                ' On a non-success result, the exception object is stored and Query serializes it
                ' along with the rest of the status.
                UpdateDict("exception", result.Exception)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Aborts the worker only while it is alive, then publishes stopped with progress 0. That
    ''' update is ignored if success was already stored. Any exception from aborting or updating is
    ''' swallowed, so Stop never throws.
    ''' </summary>
    Public Sub [Stop]()
        Try
            If (m_thread IsNot Nothing AndAlso m_thread.IsAlive) Then
                m_thread.Abort()
                UpdateStatus(EnumState.stopped, 0)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy of the status, so callers cannot change m_status and need no lock. The copy
    ''' is made by serializing to JSON and parsing back while holding mutex_status. If that
    ''' conversion throws, the loop tries again until it succeeds.
    ''' </summary>
    Public Function Query() As Object
        Dim result As Object = Nothing

        While True
            Try

                SyncLock mutex_status
                    ' Values come back as the JSON helpers produce them, not as the original
                    ' objects. Enum states and stored exceptions therefore arrive in their
                    ' serialized form.
                    result = DirectCast(Utils.ParaseDictionaryFromJson(Utils.ParaseJsonFromDictionary(m_status)), Dictionary(Of Object, Object))
                End SyncLock
            Catch ex As Exception

                Continue While
            End Try
            Exit While
        End While
        Return result
    End Function
#End Region

End Class
