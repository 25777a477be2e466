' Stand-in for the maker's PDF library (file checks and info), handing the work to Debian's
' tools: PDFs are read with pdfinfo, images with System.Drawing.

Namespace ZenvitorPDFUtils.Processors

    ''' <summary>
    ''' What an input file is: type by extension, state (can it be opened, with the password for
    ''' an encrypted PDF), pages, encryption and image size.
    ''' </summary>
    Public Class FileInfo
        Private m_type As EnumFileType = EnumFileType.none
        Private m_state As EnumState = EnumState.none
        Private m_exception As Exception = Nothing
        Private m_pages As Integer = 0
        Private m_encrypted As Boolean = False
        Private m_width As Integer = 0
        Private m_height As Integer = 0

        Public Shared Function GetFileType(path As String) As EnumFileType
            Select Case If(IO.Path.GetExtension(If(path, "")), "").ToLowerInvariant()
                Case ".pdf" : Return EnumFileType.pdf
                Case ".doc", ".docx", ".docm", ".dot", ".dotx", ".rtf", ".odt", ".wps" : Return EnumFileType.word
                Case ".ppt", ".pptx", ".pps", ".ppsx", ".odp" : Return EnumFileType.ppt
                Case ".xls", ".xlsx", ".xlsm", ".csv", ".ods" : Return EnumFileType.excel
                Case ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff" : Return EnumFileType.image
                Case ".dxf", ".dwg" : Return EnumFileType.cad
                Case Else : Return EnumFileType.none
            End Select
        End Function

        ''' <summary>
        ''' success when the file opens; a wrong or missing password on an encrypted PDF is failed,
        ''' a missing or unreadable file failed_invalid_file; the reason goes to exception.
        ''' </summary>
        Public Shared Function CheckFileState(path As String, password As String, ByRef exception As Exception) As EnumState
            Dim info = GetInfo(path, password)
            exception = info.m_exception
            Return info.m_state
        End Function

        Public Shared Function GetInfo(path As String, password As String) As FileInfo
            Dim info As New FileInfo With {.m_type = GetFileType(path)}
            Try
                If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("The file does not exist", path)
                Select Case info.m_type
                    Case EnumFileType.pdf
                        Dim code As Integer, errors As String = Nothing
                        Dim output = BaseProcessor.Exec("pdfinfo", Job.PopplerPassword(password).Concat({path}), code, errors)
                        If code <> 0 AndAlso errors.Contains("Incorrect password") Then
                            info.m_encrypted = True
                            info.m_state = EnumState.failed
                            info.m_exception = New UnauthorizedAccessException(If(String.IsNullOrEmpty(password), "The PDF is encrypted: a password is needed", "The password of the PDF is wrong"))
                            Return info
                        End If
                        If code <> 0 Then Throw New IO.InvalidDataException($"Not a readable PDF: {errors}")
                        Dim pages = Text.RegularExpressions.Regex.Match(output, "^Pages:\s+(\d+)", Text.RegularExpressions.RegexOptions.Multiline)
                        info.m_pages = If(pages.Success, Integer.Parse(pages.Groups(1).Value), 0)
                        info.m_encrypted = Text.RegularExpressions.Regex.IsMatch(output, "^Encrypted:\s+yes", Text.RegularExpressions.RegexOptions.Multiline)
                    Case EnumFileType.image
                        Using img = Drawing.Image.FromFile(path)
                            info.m_width = img.Width
                            info.m_height = img.Height
                            info.m_pages = 1
                        End Using
                End Select
                info.m_state = EnumState.success
            Catch ex As Exception
                info.m_state = EnumState.failed_invalid_file
                info.m_exception = ex
            End Try
            Return info
        End Function

        Public Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"type", m_type.ToString()}, {"state", m_state.ToString()}, {"pages", m_pages},
                {"encrypted", m_encrypted}, {"width", m_width}, {"height", m_height},
                {"exception", m_exception?.Message}}
        End Function
    End Class

End Namespace
