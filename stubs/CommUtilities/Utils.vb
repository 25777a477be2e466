' Stand-in for the maker's common library (Zenvitor.CommUtilities), which no registry serves:
' the members the program calls, doing their work for real (JSON over Newtonsoft, MD5, an INI
' file, the registry, a log file, downloads with WebClient).
Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Zenvitor.CommUtilities

    ''' <summary>
    ''' Shared helpers: JSON, hashing, time, INI file, registry, folders, versions, shell.
    ''' </summary>
    Public Class Utils
        Private Shared ReadOnly m_epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ''' <summary>
        ''' Nothing when the text is not JSON; never throws.
        ''' </summary>
        Public Shared Function ParseJson(text As String) As JToken
            Try
                Return JToken.Parse(text)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Function SerializeObjectToJsonString(obj As Object) As String
            Return JsonConvert.SerializeObject(obj)
        End Function

        ''' <summary>
        ''' The value of a JValue, or the token itself; default_value when json is no object or
        ''' the key is missing or null.
        ''' </summary>
        Public Shared Function GetJsonValueFromKey(json As Object, key As String, default_value As Object) As Object
            Dim token = TryCast(json, JObject)?(key)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then
                Return default_value
            End If
            Return If(TypeOf token Is JValue, DirectCast(token, JValue).Value, token)
        End Function

        ''' <summary>
        ''' The token at the path of keys, or Nothing.
        ''' </summary>
        Public Shared Function GetJsonValueFromKey(json As Object, keys As String()) As Object
            Dim token = TryCast(json, JToken)
            For Each key In keys
                token = TryCast(token, JObject)?(key)
            Next
            Return token
        End Function

        Public Shared Function ParaseJsonFromDictionary(dict As Object) As String
            Return JsonConvert.SerializeObject(dict)
        End Function

        Public Shared Function ParaseDictionaryFromJson(json As String) As Object
            Return JsonConvert.DeserializeObject(Of Dictionary(Of Object, Object))(json)
        End Function

        ''' <summary>
        ''' Lowercase hex MD5 of the UTF-8 text, cut to length characters (32 is the whole hash).
        ''' </summary>
        Public Shared Function MD5(text As String, length As Integer) As String
            Using md = Security.Cryptography.MD5.Create()
                Dim hash = md.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))
                Return String.Concat(hash.Select(Function(b) b.ToString("x2"))).Substring(0, length)
            End Using
        End Function

        ''' <summary>
        ''' Time since the Unix epoch (now when no time is given), in seconds or milliseconds.
        ''' </summary>
        Public Shared Function GetTimestamp(Optional time As DateTime = Nothing, Optional inSeconds As Boolean = True) As Long
            Dim ms = GetTotalMilliseconds(If(time = Nothing, DateTime.UtcNow, time))
            Return If(inSeconds, ms \ 1000, ms)
        End Function

        ''' <summary>
        ''' Milliseconds since the Unix epoch in UTC, as the page's Date.now().
        ''' </summary>
        Public Shared Function GetTotalMilliseconds(time As DateTime) As Long
            Return CLng(Math.Floor((time.ToUniversalTime() - m_epoch).TotalMilliseconds))
        End Function

        ''' <summary>
        ''' A plain INI file: [section] headers and key=value lines.
        ''' </summary>
        Public Class INI
            Private Shared ReadOnly m_lock As New Object

            Public Shared Function GetINI(section As String, key As String, default_value As String, file As String) As String
                SyncLock m_lock
                    Dim lines = ReadLines(file)
                    Dim index = FindKey(lines, section, key)
                    Return If(index < 0, default_value, lines(index).Substring(lines(index).IndexOf("="c) + 1))
                End SyncLock
            End Function

            ''' <summary>
            ''' Returns 1 when written, 0 on failure.
            ''' </summary>
            Public Shared Function WriteINI(section As String, key As String, value As String, file As String) As Long
                SyncLock m_lock
                    Try
                        Dim lines = ReadLines(file)
                        Dim index = FindKey(lines, section, key)
                        If index >= 0 Then
                            lines(index) = key & "=" & value
                        Else
                            Dim header = lines.FindIndex(Function(l) l.Trim() = "[" & section & "]")
                            If header < 0 Then
                                lines.Add("[" & section & "]")
                                header = lines.Count - 1
                            End If
                            lines.Insert(header + 1, key & "=" & value)
                        End If
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)))
                        IO.File.WriteAllLines(file, lines)
                        Return 1
                    Catch ex As Exception
                        Return 0
                    End Try
                End SyncLock
            End Function

            Private Shared Function ReadLines(file As String) As List(Of String)
                Return If(IO.File.Exists(file), IO.File.ReadAllLines(file).ToList(), New List(Of String))
            End Function

            ''' <summary>
            ''' The line index of key in section, or -1.
            ''' </summary>
            Private Shared Function FindKey(lines As List(Of String), section As String, key As String) As Integer
                Dim current As String = Nothing
                For i = 0 To lines.Count - 1
                    Dim line = lines(i).Trim()
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        current = line.Substring(1, line.Length - 2)
                    ElseIf current = section AndAlso line.Contains("=") AndAlso line.Substring(0, line.IndexOf("="c)).Trim() = key Then
                        Return i
                    End If
                Next
                Return -1
            End Function
        End Class

        ''' <summary>
        ''' Reads a value under HKCU\Software\appName; default_value when it is missing.
        ''' </summary>
        Public Shared Function GetRegistry(appName As String, name As String, default_value As String) As String
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & appName)
                Return If(key?.GetValue(name)?.ToString(), default_value)
            End Using
        End Function

        Public Shared Sub WriteRegistry(appName As String, name As String, value As Object)
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & appName)
                key.SetValue(name, value)
            End Using
        End Sub

        Public Shared Function CreateDirectory(folder As String, Optional subFolder As String = "") As Boolean
            Try
                Directory.CreateDirectory(Path.Combine(folder, subFolder))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The first dotted version number in the text (e.g. "1.2.3" in "V1.2.3 beta"), or "".
        ''' </summary>
        Public Shared Function GetVer(text As String) As String
            Return System.Text.RegularExpressions.Regex.Match(If(text, ""), "\d+(\.\d+)+").Value
        End Function

        Public Shared Function GetFileVersion(file As String) As String
            Return FileVersionInfo.GetVersionInfo(file).FileVersion
        End Function

        ''' <summary>
        ''' A Size, or "WxH" text; otherwise default_value (Size.Empty when Nothing).
        ''' </summary>
        Public Shared Function ParseWindowSize(value As Object, default_value As Object) As Drawing.Size
            If TypeOf value Is Drawing.Size Then
                Return value
            End If
            Dim parts = Convert.ToString(value).ToLower().Split("x"c)
            Dim width, height As Integer
            If parts.Length = 2 AndAlso Integer.TryParse(parts(0), width) AndAlso Integer.TryParse(parts(1), height) Then
                Return New Drawing.Size(width, height)
            End If
            Return If(default_value Is Nothing, Drawing.Size.Empty, default_value)
        End Function

        ''' <summary>
        ''' Opens a file, folder or URL with the desktop's handler (xdg-open: Mono shell-opens
        ''' programs only); False when it could not start.
        ''' </summary>
        Public Shared Function OpenFile(file As String) As Boolean
            Try
                Process.Start("xdg-open", """" & file & """")
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A stable id of this machine and user, shaped as a GUID.
        ''' </summary>
        Public Shared Function GetOSGUID() As String
            Return Guid.ParseExact(MD5(Environment.MachineName & Environment.UserName, 32), "N").ToString()
        End Function
    End Class

    ''' <summary>
    ''' The user's folders for this program: %AppData%\Company\Product (~/.config/... on Mono).
    ''' </summary>
    Public Class Config
        Public Shared ReadOnly Property UserAppDataPath As String
            Get
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.CompanyName, Application.ProductName)
                Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

        Public Shared ReadOnly Property UserAppLogDir As String
            Get
                Dim folder = Path.Combine(UserAppDataPath, "Logs")
                Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

        Public Shared ReadOnly Property AppConfigFile As String
            Get
                Return Path.Combine(UserAppDataPath, "config.ini")
            End Get
        End Property

        Public Shared ReadOnly Property MyDocuments As String
            Get
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Appends time-stamped lines to a log file.
    ''' </summary>
    Public Class Log
        Private ReadOnly m_file As String
        Private ReadOnly m_version As String

        Public Sub New(file As String, version As String)
            m_file = file
            m_version = version
        End Sub

        ''' <summary>
        ''' Creates the log folder, starts the file anew past 5 MB and writes a start line.
        ''' </summary>
        Public Sub Check()
            Directory.CreateDirectory(Path.GetDirectoryName(m_file))
            If IO.File.Exists(m_file) AndAlso New IO.FileInfo(m_file).Length > 5 * 1024 * 1024 Then
                IO.File.Delete(m_file)
            End If
            i("Log opened, version " & m_version)
        End Sub

        Public Sub i(message As Object)
            Write("I", message)
        End Sub

        Public Sub w(message As Object)
            Write("W", message)
        End Sub

        Public Sub e(message As Object)
            Write("E", message)
        End Sub

        Private Sub Write(level As String, message As Object)
            SyncLock Me
                Try
                    IO.File.AppendAllText(m_file, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{level}] {message}{Environment.NewLine}")
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub
    End Class

    Public Class DownloadCompletedEventArgs
        Inherits EventArgs
        Public Property [Error] As Exception
        Public Property FileName As String
    End Class

    Public Delegate Sub DownloadCompletedEventHandler(sender As Object, e As DownloadCompletedEventArgs)

    ''' <summary>
    ''' One file download with WebClient.
    ''' </summary>
    Public Class EasyHttp
        Private m_client As Net.WebClient = Nothing

        ''' <summary>
        ''' Downloads url into fileName; completed gets the error (a cancel is an
        ''' OperationCanceledException) and the file name. Without keepPartial a failed download's
        ''' file is removed. Without a synchronization context WebClient posts its events to the
        ''' thread pool, where a last progress could run after completed; none is passed on then.
        ''' </summary>
        Public Sub DownloadFileAsync(url As String, progress As Net.DownloadProgressChangedEventHandler, completed As DownloadCompletedEventHandler, useCache As Boolean, fileName As String, keepPartial As Boolean, userState As Object)
            m_client = New Net.WebClient()
            If Not useCache Then
                m_client.CachePolicy = New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
            End If
            Dim done = False
            AddHandler m_client.DownloadProgressChanged, Sub(sender, e)
                                                             SyncLock Me
                                                                 If Not done Then progress(sender, e)
                                                             End SyncLock
                                                         End Sub
            AddHandler m_client.DownloadFileCompleted, Sub(sender, e)
                                                           Dim err = If(e.Cancelled, New OperationCanceledException(), e.Error)
                                                           If err IsNot Nothing AndAlso Not keepPartial Then
                                                               IO.File.Delete(fileName)
                                                           End If
                                                           SyncLock Me
                                                               done = True
                                                               completed(Me, New DownloadCompletedEventArgs With {.Error = err, .FileName = fileName})
                                                           End SyncLock
                                                       End Sub
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
            m_client.DownloadFileAsync(New Uri(url), fileName, userState)
        End Sub

        Public Sub CancelDownload()
            m_client.CancelAsync()
        End Sub
    End Class

    Public Class HardwareInfo
        ''' <summary>
        ''' Uppercase hex MD5 of the machine's name, processor count and OS.
        ''' </summary>
        Public Shared Function FingerPrint() As String
            Return Utils.MD5(Environment.MachineName & Environment.ProcessorCount & Environment.OSVersion.ToString(), 32).ToUpper()
        End Function
    End Class

    Public Class DpiHelper
        ''' <summary>
        ''' Windows Forms under Mono has no per-process DPI awareness to switch on.
        ''' </summary>
        Public Shared Sub SetDpiAware()
        End Sub

        ''' <summary>
        ''' The screen's horizontal DPI over 96.
        ''' </summary>
        Public Shared ReadOnly Property DpiScaleFactorX As Single
            Get
                Try
                    Using g = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                        Return g.DpiX / 96.0F
                    End Using
                Catch ex As Exception
                    Return 1.0F
                End Try
            End Get
        End Property
    End Class

    Public Class Feedback
        Public Shared Property ContactEmail As String = String.Empty
    End Class

End Namespace
