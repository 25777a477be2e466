Imports Zenvitor.CommUtilities
Imports System.Text
Imports ZenvitorPDFUtils.Processors

Public Class FileManager
    Private Shared ReadOnly m_dict As New Dictionary(Of String, List(Of FileInfo))
    ''' <summary>
    ''' File Info
    ''' </summary>
    Public Class FileInfo
        ''' <summary>
        ''' Nothing means no check has started, True means a check is running, and False means it
        ''' has finished.
        ''' </summary>
        Friend Property IsChecking As Boolean? = Nothing
        Public Property CheckingTask As Threading.Tasks.Task = Nothing
        ''' <summary>
        ''' file size
        ''' </summary>
        Public Property Size As Long = 0

        ''' <summary>
        ''' file full name, include path
        ''' </summary>
        Public Property FullName As String = String.Empty
        ''' <summary>
        ''' file name
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(FullName)
            End Get
        End Property

        ''' <summary>
        ''' file last modified time
        ''' </summary>
        ''' <remarks>used for get exact file for every dialog showed</remarks>
        Public Property LastModified As String
        ''' <summary>
        ''' file last modified time as DateTime
        ''' </summary>
        ''' <remarks>used for get file info</remarks>
        Friend Property LastModifiedTime As DateTime = DateTime.MinValue

        ''' <summary>
        ''' file added as current time(how ticks)
        ''' </summary>
        ''' <remarks>used for get exact file for first show</remarks>
        Public Property AddedAtTime As DateTime
        ''' <summary>
        ''' file added as current time(miliseconds)
        ''' </summary>
        ''' <remarks>used for get exact file for first show(js side use ->new Date(addedAt))</remarks>
        Public Property AddedAt As Long = 0

        ''' <summary>
        ''' file info
        ''' </summary>
        Public Property ExtraInfo As ZenvitorPDFUtils.Processors.FileInfo = Nothing

        ''' <summary>
        ''' file openned by password
        ''' </summary>
        Friend Property Password As String = String.Empty
        Public Property AddedBy As enumAddedBy = enumAddedBy.Dialog

        Private m_hash As String = String.Empty
        Public ReadOnly Property Hash As String
            Get
                ' The hash is cached on first read, so later changes to FullName or Size do not
                ' change it.
                If (String.IsNullOrEmpty(m_hash)) Then
                    ' Only the name and size feed the hash, not the folder, so same-named files of
                    ' equal size in different folders share one key. E.g. "a.pdf" at 1024 bytes
                    ' hashes "a.pdf1024".
                    Dim str = String.Format("{0}{1}", Name, Size)
                    m_hash = Utils.MD5(str, 32)

                End If

                Return m_hash
            End Get
        End Property


        Public Overrides Function ToString() As String
            Dim builder = New StringBuilder()
            builder.AppendLine(String.Format("FullName: {0}", FullName))
            builder.AppendLine(String.Format("Size: {0}", Size))
            builder.AppendLine(String.Format("LastModified: {0}", LastModified))
            builder.AppendLine(String.Format("AddedAt: {0}", AddedAt))
            builder.AppendLine(String.Format("AddedBy: {0}", AddedBy.ToString()))
            builder.AppendLine(String.Format("Hash: {0}", Hash))

            Return builder.ToString()
        End Function


        Public Function ToDictionary() As Dictionary(Of String, Object)
            Dim dict As New Dictionary(Of String, Object) From {
                {"full_name", FullName},
                {"size", Size},
                {"last_modified", LastModified},
                {"last_modified_time", LastModifiedTime},
                {"added_at", AddedAt},
                {"added_at_time", AddedAtTime},
                {"added_by", AddedBy},
                {"added_by_desc", AddedBy.ToString()},
                {"hash", Hash}
            }

            If (ExtraInfo IsNot Nothing) Then
                dict.Add("extra_info", CType(ExtraInfo.ToDictionary(), Dictionary(Of String, Object)))
            Else
                dict.Add("extra_info", Nothing)
            End If
            Return dict
        End Function
    End Class


    ''' <summary>
    ''' FileAddedBy(just for debug)
    ''' </summary>
    Public Enum enumAddedBy
        Dialog = 1
        DragDrop = 2
        CmdLine = 3
    End Enum


    ''' <summary>
    ''' Add
    ''' </summary>
    ''' <param name="info"></param>
    Private Shared Sub Add(info As FileInfo)
        ' The same hash is appended, never replaced, so a list keeps every add in insertion order.
        If (m_dict.ContainsKey(info.Hash)) Then
            m_dict(info.Hash).Add(info)
            Return
        End If

        m_dict.Add(info.Hash, New List(Of FileInfo) From {info})
    End Sub
    ''' <summary>
    ''' Get file last modified time as milliseconds since 1970/1/1
    ''' </summary>
    ''' <param name="modifiedDate">last write time</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetLastModified(modifiedDate As DateTime) As String
        ' The 1970-01-01 value is converted to local time, and LastWriteTime is local, so the
        ' difference is milliseconds since the Unix epoch. Floor drops the sub-millisecond part.
        Dim ts As TimeSpan = modifiedDate - TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(1970, 1, 1))
        Dim totalMilliseconds = CLng(Math.Floor(ts.TotalMilliseconds))

        ' ToFileTime counts 100-nanosecond ticks, so Mod 10000 is the part below one millisecond.
        ' A remainder of 9990 or more (under 1 microsecond short) rounds up, e.g. remainder 9995
        ' adds 1 to the floored value.
        If (modifiedDate.ToFileTime() Mod 10000 >= 9990) Then
            totalMilliseconds += 1
        End If
        Return totalMilliseconds.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Add File
    ''' </summary>
    ''' <param name="file">full name file</param>
    ''' <param name="addedBy">FileAddedBy</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Add([file] As String, addedBy As enumAddedBy) As String
        Try
            ' AddedAtTime and AddedAt come from one reading of Now, so they always agree.
            Dim currentTime = Now
            Dim dInfo = New IO.FileInfo([file])

            Dim info = New FileInfo()
            info.FullName = [file]
            info.Size = dInfo.Length
            info.LastModifiedTime = dInfo.LastWriteTime
            info.LastModified = GetLastModified(dInfo.LastWriteTime)

            info.AddedAtTime = currentTime
            info.AddedAt = Utils.GetTotalMilliseconds(currentTime)
            info.AddedBy = addedBy
            ' The entry is registered before its extra info check starts, so Get can return it
            ' while ExtraInfo is still Nothing.
            Add(info)

            ' A failure while logging must not abort an add that has already been registered.
            Try
                Logger.Log.i($"{info.Hash} -> {info.FullName}, Size: {info.Size}, WRITE: {info.LastModified} : {dInfo.LastWriteTime.ToString("yyyyMMddHHmmss")} : {dInfo.LastWriteTime.ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)} : {(dInfo.LastWriteTime - TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(1970, 1, 1))).TotalMilliseconds} : {dInfo.LastWriteTime.ToFileTime()})")
            Catch
            End Try

            GetFileExtraInfo(info, String.Empty)
            ' Id format is "0-0-0-hash-lastModified". With a 0..0 range, the fallback in Get skips
            ' Dialog entries whose AddedAt is above zero.
            Return String.Format("0-0-0-{0}-{1}", info.Hash, info.LastModified)
        Catch ex As Exception
            Logger.Log.e(ex)

        End Try

        ' Any failure, such as an unreadable or missing file, returns Nothing after logging.
        Return Nothing
    End Function

    ''' <summary>
    ''' A check starts when no password is given or when it differs from the stored one. An empty
    ''' password always restarts the check.
    ''' </summary>
    Private Shared Sub GetFileExtraInfo(ByRef info As FileInfo, password As String)
        Dim needCheck = False
        If (String.IsNullOrEmpty(password)) Then
            needCheck = True
        Else
            If (Not String.IsNullOrEmpty(password) AndAlso password <> info.Password) Then
                needCheck = True
            End If
        End If

        If (Not needCheck) Then
            Return
        End If

        info.IsChecking = True
        info.Password = password
        ' ExtraInfo is cleared first, so readers see Nothing until the background GetInfo
        ' finishes.
        info.ExtraInfo = Nothing
        ' The FileInfo is passed as task state, and its fields are set from a thread-pool thread.
        info.CheckingTask = Threading.Tasks.Task.Factory.StartNew(
            Sub(ee)
                Dim i = DirectCast(ee, FileInfo)
                Dim fInfo = ZenvitorPDFUtils.Processors.FileInfo.GetInfo(i.FullName, password)
                ' A check for another password started since then, and its result is the one kept.
                If i.Password <> password Then Return
                i.ExtraInfo = fInfo
                i.IsChecking = False
                i.CheckingTask = Nothing

            End Sub, info)
    End Sub

    ''' <summary>
    ''' return input dialog's filter(like *.jpg;*.tif)
    ''' </summary>
    ''' <param name="acceptFilters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFilter(acceptFilters As List(Of String)) As String
        ' Each filter needs its leading dot, e.g. {".pdf", ".docx"} gives "All Supported Files
        ' (*.pdf,*.docx)|*.pdf;*.docx". With no filters, all files are offered.
        Dim f = "All files (*.*)|*.*"

        Try
            If (acceptFilters IsNot Nothing AndAlso acceptFilters.Count > 0) Then
                Dim filters = New List(Of String)
                For Each filter As String In acceptFilters
                    f = filter
                    filters.Add(String.Format("*{0}", filter))
                Next
                f = String.Format("All Supported Files ({0})|{1}", String.Join(",", filters.ToArray()), String.Join(";", filters.ToArray()))
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return f
    End Function

    ''' <summary>
    ''' get file info
    ''' </summary>
    ''' <param name="id">file hash(file name + size) </param>
    ''' <param name="password">password(Optional)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function [Get](id As String, Optional password As String = "") As FileInfo
        Dim info As FileInfo = Nothing
        Try
            'dialogNumber => addedAtFrom => addedAtTo => fileHash => lastModified
            'addedAtFrom is for dialog, files added before it are skipped
            'addedAtTo is for dialog, current dialog's time
            'fileHash is for file(instead of full), it used name + size as md5
            Dim provideArgs = id.Split("-"c)
            ' An id that does not split into exactly five parts returns Nothing without a log
            ' entry. A pre-1970 write time gives a negative LastModified, which adds a sixth part.
            If (provideArgs.Count = 5) Then
                Dim dialogNumber = Integer.Parse(provideArgs(0))
                Dim addedAtFrom = Long.Parse(provideArgs(1))
                Dim addedAtTo = Long.Parse(provideArgs(2))
                Dim hash = provideArgs(3)
                Dim lastModified = provideArgs(4)

                If (m_dict.ContainsKey(hash)) Then
                    Dim infos = m_dict(hash).ToArray()
                    'before, files will replace to new file with same path, now , it will not, so, just check the file info exists
                    If (infos.Length = 1) Then
                        info = infos.FirstOrDefault()
                    Else

                        ' The newest entry with an exact LastModified match wins.
                        For Each oneFile In infos.Reverse()
                            If (oneFile.LastModified = lastModified) Then
                                info = oneFile
                                Exit For
                            End If
                        Next

                        ' Fallback order, newest first: take a Dialog entry only if AddedAt lies
                        ' within addedAtFrom..addedAtTo, otherwise take the first non-Dialog
                        ' entry.
                        If (info Is Nothing) Then
                            For Each oneFile In infos.Reverse()
                                If (oneFile.AddedBy = enumAddedBy.Dialog) Then
                                    If (oneFile.AddedAt < addedAtFrom OrElse oneFile.AddedAt > addedAtTo) Then
                                        Continue For
                                    Else
                                        info = oneFile
                                        Exit For
                                    End If

                                End If

                                info = oneFile
                                Exit For
                            Next
                        End If
                    End If
                Else
                    Logger.Log.w("The id doesn't exist: " & id)
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' A non-empty password re-runs the extra info check when it differs from the stored one.
        If (info IsNot Nothing AndAlso Not String.IsNullOrEmpty(password)) Then
            GetFileExtraInfo(info, password)
        End If

        Return info
    End Function
End Class
