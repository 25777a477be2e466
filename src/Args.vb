' Turns a task JSON object into an Args instance. Parse reads the action and task id and resolves
' each entry of the files array through FileManager into a FileMetaInfo carrying the full path and
' password. It also keeps the args member, which GetArg and GetArgs search later. Exceptions
' raised while parsing are logged and stored in ParseException rather than passed to the caller,
' so callers should check ParseException before using the other values.
Imports System.Web
Imports System.Collections.Generic
Imports System.Linq
Imports ZenvitorPDFUtils.Processors
Imports Zenvitor.CommUtilities

Public Class Args

    Dim m_task_file As String = String.Empty
    ''' <summary>
    ''' Holds the whole task object, while m_json_arg holds only its "args" member, and only
    ''' m_json_arg is searched by GetArgs.
    ''' </summary>
    Dim m_json = Nothing
    Dim m_json_arg = Nothing
    Dim m_action As String = String.Empty
    ''' <summary>
    ''' Stays Nothing rather than an empty array when no file resolves, so readers of Inputs must
    ''' test for Nothing.
    ''' </summary>
    Dim m_inputs As FileMetaInfo() = Nothing
    Dim m_output = String.Empty
    Dim m_taskid As String = String.Empty

    Friend Property SolidframeworkLicenseCode As String = String.Empty

    Public Property ParseException As Exception = Nothing

    Public ReadOnly Property RawJson As String
        Get
            Return Utils.SerializeObjectToJsonString(m_json)
        End Get
    End Property

    Public ReadOnly Property Action As String
        Get
            Return m_action
        End Get
    End Property

    Public ReadOnly Property TaskID As String
        Get
            Return m_taskid
        End Get
    End Property

    Public Property Inputs As ZenvitorPDFUtils.Processors.FileMetaInfo()
        Get
            Return m_inputs
        End Get
        Friend Set(ByVal value As ZenvitorPDFUtils.Processors.FileMetaInfo())
            m_inputs = value
        End Set
    End Property

    Public Property OutputDir As String = ""

    ''' <summary>
    ''' When the key is missing, default_value is returned instead; it is an empty string unless the
    ''' caller passes one.
    ''' </summary>
    Public Function GetArg(key As String, Optional default_value As Object = "") As String
        Dim v = GetArgs(New String() {key})
        If v IsNot Nothing Then
            Return v.ToString
        End If
        Return default_value
    End Function

    ''' <summary>
    ''' With no keys it returns the whole args object; otherwise the lookup runs on the args object
    ''' alone, never on the top-level task.
    ''' </summary>
    Public Function GetArgs(Optional keys As String() = Nothing) As Object
        If keys Is Nothing Then
            Return m_json_arg
        Else
            Return Utils.GetJsonValueFromKey(m_json_arg, keys)
        End If
    End Function

    Public Shared Function Parse(jsonObject) As Args
        Dim ret As New Args
        Try
            ret.m_json = jsonObject
            If ret.m_json IsNot Nothing Then
                ret.m_action = Utils.GetJsonValueFromKey(ret.m_json, "action", "")
                ret.m_taskid = Utils.GetJsonValueFromKey(ret.m_json, "task_id", "")
                Dim inputs = Utils.GetJsonValueFromKey(ret.m_json, New String() {"files"})
                Dim list As New List(Of ZenvitorPDFUtils.Processors.FileMetaInfo)

                For Each jo In inputs
                    ' Entries whose file_id FileManager cannot resolve are skipped without error,
                    ' so Inputs can hold fewer items than the files array.
                    Dim i = FileManager.Get(Utils.GetJsonValueFromKey(jo, "file_id", ""), "")
                    If i IsNot Nothing Then
                        Dim fmi As New ZenvitorPDFUtils.Processors.FileMetaInfo()
                        fmi.FileName = i.FullName
                        fmi.Password = Utils.GetJsonValueFromKey(jo, "password", "")
                        list.Add(fmi)
                    End If
                Next
                If list.Count > 0 Then
                    ret.m_inputs = list.ToArray
                End If
                ' Read after the files loop, so an exception inside the loop leaves m_json_arg as
                ' Nothing and GetArgs then returns Nothing.
                ret.m_json_arg = Utils.GetJsonValueFromKey(ret.m_json, New String() {"args"})
            Else
                ' A Nothing input still returns an Args with empty action and task id, and with
                ' this exception set.
                ret.ParseException = New Exception("Unable to parse task json data")
            End If
        Catch ex As Exception
            ret.ParseException = ex
            Logger.Log.e(ex)
        End Try
        Return ret
    End Function

End Class
