' Stand-in for the maker's PDF library (processor base, options, tool runner), handing the work
' to Debian's tools.

Imports System.Collections
Imports System.Threading

Namespace ZenvitorPDFUtils.Processors

    Public Class FileMetaInfo
        Public Property FileName As String
        Public Property Password As String
        Public Property State As EnumState = EnumState.none
        Public Property Exception As Exception
    End Class

    Public Class ProgressEventArgs
        Inherits EventArgs
        ''' <summary>Percent done, 0 to 100.</summary>
        Public Property Progress As Integer
    End Class

    Public Class BaseOptions
        Public Property InputFiles As FileMetaInfo()
        Public Property OutputDir As String
        ''' <summary>The task's "args" object (a JToken) or Nothing.</summary>
        Public Property Args As Object
        Public Property ConvertPriority As enumConvertPriority = enumConvertPriority.quality
        Friend ReadOnly m_logs As New Dictionary(Of String, Long)

        ''' <summary>Copies the caller's step timestamps; they go out with the track data.</summary>
        Public Sub CopyLogs(logs As Dictionary(Of String, Long))
            For Each pair In logs
                m_logs(pair.Key) = pair.Value
            Next
        End Sub
    End Class

    Public Class ProcessResult
        Public Property State As EnumState = EnumState.none
        Public Property Exception As Exception
        ''' <summary>The output paths (strings).</summary>
        Public ReadOnly Property OutputFiles As New List(Of Object)
    End Class

    ''' <summary>
    ''' Runs one job: Convert reports progress per input, passes each tool command line to debug,
    ''' calls track once at the end and returns the outputs, moved into OutputDir as
    ''' &lt;input name&gt;.&lt;ext&gt; (" (2)" etc. when taken). Any failure, a tool's included, is a
    ''' failed result; an abort of the thread (a stopped task) kills the tool and gives stopped.
    ''' </summary>
    Public MustInherit Class BaseProcessor
        Public Delegate Sub ProgressChangedDelegate(sender As Object, e As ProgressEventArgs)
        Public Delegate Sub DebugDelegate(sender As Object, e As Object)
        Public Delegate Sub TrackDelegate(sender As Object, data As Dictionary(Of String, String))

        ''' <summary>Tool name -> Debian package, for the message when a tool is missing.</summary>
        Private Shared ReadOnly m_packages As New Dictionary(Of String, String) From {
            {"soffice", "libreoffice-writer"}, {"pdftotext", "poppler-utils"}, {"pdftohtml", "poppler-utils"},
            {"pdftoppm", "poppler-utils"}, {"pdfinfo", "poppler-utils"}, {"pdfimages", "poppler-utils"},
            {"qpdf", "qpdf"}, {"gs", "ghostscript"}, {"img2pdf", "img2pdf"}, {"tesseract", "tesseract-ocr"}}
        Private Shared m_tools As Dictionary(Of String, String) = Nothing

        ''' <summary>Finds the tools on PATH. Runs by itself on first use when never called.</summary>
        Public Shared Sub Init()
            Dim found As New Dictionary(Of String, String)
            Dim dirs = If(Environment.GetEnvironmentVariable("PATH"), "").Split(IO.Path.PathSeparator)
            For Each tool In m_packages.Keys
                Dim hit = dirs.Where(Function(d) d <> "").Select(Function(d) IO.Path.Combine(d, tool)).FirstOrDefault(AddressOf IO.File.Exists)
                If hit IsNot Nothing Then found(tool) = hit
            Next
            m_tools = found
        End Sub

        ''' <summary>Does the work for one input (or for all, when JoinsInputs), writing into job.Out.</summary>
        Friend MustOverride Sub Work(job As Job, files As FileMetaInfo())

        ''' <summary>True when all inputs make one output (merge, images to PDF).</summary>
        Friend Overridable ReadOnly Property JoinsInputs As Boolean
            Get
                Return False
            End Get
        End Property

        Friend Overridable Function ActionName(options As BaseOptions) As String
            Return Me.GetType().Name
        End Function

        Public Function Convert(options As BaseOptions, progress As ProgressChangedDelegate, debug As DebugDelegate, track As TrackDelegate) As ProcessResult
            Dim result As New ProcessResult()
            Dim job As New Job(Me, options, debug)
            Try
                Dim inputs = If(options.InputFiles, New FileMetaInfo() {})
                If inputs.Length = 0 Then Throw New ArgumentException("There is no input file")
                Dim groups = If(JoinsInputs, {inputs}, inputs.Select(Function(f) {f}).ToArray())
                For i = 0 To groups.Length - 1
                    result.OutputFiles.AddRange(job.Process(groups(i)))
                    progress?.Invoke(Me, New ProgressEventArgs With {.Progress = (i + 1) * 100 \ groups.Length})
                Next
                result.State = EnumState.success
            Catch ex As ThreadAbortException
                Thread.ResetAbort()
                result.State = EnumState.stopped
                result.Exception = New OperationCanceledException("The task was stopped")
            Catch ex As Exception
                result.State = EnumState.failed
                result.Exception = ex
            Finally
                job.Cleanup()
            End Try

            Dim data As New Dictionary(Of String, String) From {
                {"action", ActionName(options)}, {"state", result.State.ToString()}, {"outputs", result.OutputFiles.Count.ToString()}}
            For Each pair In options.m_logs
                data(pair.Key) = pair.Value.ToString()
            Next
            Try
                track?.Invoke(Me, data)
            Catch
            End Try
            Return result
        End Function

        ''' <summary>Runs a tool to its end; Nothing as output when the tool is not installed.</summary>
        Friend Shared Function Exec(tool As String, args As IEnumerable(Of String), ByRef exitCode As Integer, ByRef errors As String) As String
            If m_tools Is Nothing Then Init()
            If Not m_tools.ContainsKey(tool) Then
                exitCode = -1
                errors = $"{tool} is not installed (Debian package {m_packages(tool)})"
                Return Nothing
            End If
            Dim psi As New ProcessStartInfo(m_tools(tool), String.Join(" ", args.Select(AddressOf Quote))) With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using p = Process.Start(psi)
                Try
                    Dim outText = p.StandardOutput.ReadToEndAsync()
                    Dim errText = p.StandardError.ReadToEndAsync()
                    ' Short waits keep the thread abortable (stop-task).
                    Do Until p.WaitForExit(100)
                    Loop
                    exitCode = p.ExitCode
                    errors = errText.Result.Trim()
                    Return outText.Result
                Finally
                    If Not p.HasExited Then p.Kill()
                End Try
            End Using
        End Function

        Friend Shared Function Quote(arg As String) As String
            Return """" & arg.Replace("\", "\\").Replace("""", "\""") & """"
        End Function
    End Class

    ''' <summary>
    ''' A processor with its Shared Instance and plain Options.
    ''' </summary>
    Public MustInherit Class Processor(Of T As {BaseProcessor, New})
        Inherits BaseProcessor

        Public Shared ReadOnly Property Instance As New T()

        Public Class Options
            Inherits BaseOptions
        End Class
    End Class

    ''' <summary>
    ''' One Convert call: its scratch folder, the task args and the helpers the processors share.
    ''' </summary>
    Friend Class Job
        Public ReadOnly Options As BaseOptions
        ''' <summary>Scratch folder, removed at the end.</summary>
        Public ReadOnly Temp As String = IO.Path.Combine(IO.Path.GetTempPath(), "zpdf-" & Guid.NewGuid().ToString("N"))
        ''' <summary>Where Work writes the outputs of the current input; everything in it is kept.</summary>
        Public Out As String
        ''' <summary>File name of the current input without extension; outputs start with it.</summary>
        Public Stem As String
        Private ReadOnly m_processor As BaseProcessor
        Private ReadOnly m_debug As BaseProcessor.DebugDelegate
        Private ReadOnly m_secrets As New List(Of String)
        Private m_count As Integer = 0
        ''' <summary>Standard error of the last tool run.</summary>
        Private m_errors As String = Nothing

        Public Sub New(processor As BaseProcessor, options As BaseOptions, debug As BaseProcessor.DebugDelegate)
            m_processor = processor
            Me.Options = options
            m_debug = debug
        End Sub

        Friend Function Process(files As FileMetaInfo()) As List(Of Object)
            m_count += 1
            Out = IO.Directory.CreateDirectory(IO.Path.Combine(Temp, "out" & m_count)).FullName
            Stem = IO.Path.GetFileNameWithoutExtension(files(0).FileName)
            m_processor.Work(Me, files)
            Dim target = If(String.IsNullOrEmpty(Options.OutputDir), IO.Path.GetDirectoryName(files(0).FileName), Options.OutputDir)
            IO.Directory.CreateDirectory(target)
            Return IO.Directory.GetFiles(Out).OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) CObj(MoveUnique(f, target))).ToList()
        End Function

        Private Shared Function MoveUnique(file As String, dir As String) As String
            Dim name = IO.Path.GetFileNameWithoutExtension(file)
            Dim ext = IO.Path.GetExtension(file)
            For n = 1 To Integer.MaxValue
                Dim dest = IO.Path.Combine(dir, If(n = 1, name, $"{name} ({n})") & ext)
                If IO.File.Exists(dest) Then Continue For
                Try
                    IO.File.Move(file, dest)
                    Return dest
                Catch ex As IO.IOException When IO.File.Exists(dest)
                End Try
            Next
            Return Nothing
        End Function

        Friend Sub Cleanup()
            Try
                If IO.Directory.Exists(Temp) Then IO.Directory.Delete(Temp, True)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Runs a tool (args: strings or arrays of them, flattened) and returns its standard output;
        ''' a non-zero exit throws with the tool's message. Passwords are masked in the debug line.
        ''' </summary>
        Public Function Run(tool As String, ParamArray args As Object()) As String
            Dim list As New List(Of String)
            For Each a In args
                If TypeOf a Is String OrElse Not TypeOf a Is IEnumerable Then list.Add(CStr(a)) Else list.AddRange(CType(a, IEnumerable).Cast(Of Object)().Select(Function(x) CStr(x)))
            Next
            Dim line = tool & " " & String.Join(" ", list.Select(AddressOf BaseProcessor.Quote))
            For Each s In m_secrets
                line = line.Replace(BaseProcessor.Quote(s), """***""")
            Next
            m_debug?.Invoke(m_processor, line)
            Dim code As Integer, errors As String = Nothing
            Dim output = BaseProcessor.Exec(tool, list, code, errors)
            m_errors = errors
            If code <> 0 Then Throw New InvalidOperationException($"{tool} failed (exit code {code}): {errors}")
            Return output
        End Function

        Public Function Arg(key As String, Optional fallback As String = Nothing) As String
            Dim token = TryCast(Options.Args, Newtonsoft.Json.Linq.JObject)?(key)
            If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null OrElse token.ToString() = "" Then Return fallback
            Return token.ToString()
        End Function

        Public Function RequiredArg(key As String) As String
            Dim value = Arg(key)
            If value Is Nothing Then Throw New ArgumentException($"The task args need ""{key}""")
            Return value
        End Function

        Public Function IntArg(key As String, fallback As Integer) As Integer
            Dim n As Integer
            Dim text = Arg(key, fallback.ToString())
            If Not Integer.TryParse(text, n) Then Throw New ArgumentException($"The task arg ""{key}"" is not a whole number: {text}")
            Return n
        End Function

        Public Function Secret(value As String) As String
            If Not String.IsNullOrEmpty(value) Then m_secrets.Add(value)
            Return value
        End Function

        ''' <summary>qpdf's password option for an input, none when it has no password.</summary>
        Public Function QpdfPw(f As FileMetaInfo) As String()
            Return If(String.IsNullOrEmpty(f.Password), {}, {"--password=" & Secret(f.Password)})
        End Function

        ''' <summary>poppler's options for an input's password (tried as owner and user password).</summary>
        Public Function PopplerPw(f As FileMetaInfo) As String()
            Return PopplerPassword(Secret(f.Password))
        End Function

        Friend Shared Function PopplerPassword(password As String) As String()
            Return If(String.IsNullOrEmpty(password), {}, {"-opw", password, "-upw", password})
        End Function

        ''' <summary>Path of &lt;Stem&gt;&lt;suffix&gt; in Out.</summary>
        Public Function OutFile(suffix As String) As String
            Return IO.Path.Combine(Out, Stem & suffix)
        End Function

        ''' <summary>A new empty folder in the scratch folder.</summary>
        Public Function Scratch(name As String) As String
            Return IO.Directory.CreateDirectory(IO.Path.Combine(Temp, name & m_count)).FullName
        End Function

        ''' <summary>The input as a PDF that opens without password (decrypted copy when it has one).</summary>
        Public Function Plain(f As FileMetaInfo) As String
            If String.IsNullOrEmpty(f.Password) Then Return f.FileName
            Dim copy = IO.Path.Combine(Scratch("plain"), Stem & ".pdf")
            Run("qpdf", "--decrypt", QpdfPw(f), f.FileName, copy)
            Return copy
        End Function

        ''' <summary>
        ''' soffice --convert-to into Out, with a private profile so parallel runs don't clash.
        ''' soffice exits 0 even when it cannot load a file, so the output is checked.
        ''' </summary>
        Public Sub Office(input As String, format As String, Optional infilter As String = Nothing)
            Dim profile = New Uri(IO.Path.Combine(Temp, "profile")).AbsoluteUri
            Dim output = Run("soffice", "--headless", "--norestore", "-env:UserInstallation=" & profile,
                             If(infilter Is Nothing, {}, {"--infilter=" & infilter}), "--convert-to", format, "--outdir", Out, input)
            Dim expected = IO.Path.Combine(Out, IO.Path.GetFileNameWithoutExtension(input) & "." & format.Split(":"c)(0))
            If Not IO.File.Exists(expected) Then Throw New InvalidOperationException($"soffice could not convert {IO.Path.GetFileName(input)}: {If(m_errors <> "", m_errors, output.Trim())}")
        End Sub

        ''' <summary>pdftoppm -r 300, then one tesseract run over all pages: "txt" or "pdf" into Out.</summary>
        Public Sub Ocr(f As FileMetaInfo, format As String)
            Dim lang = Arg("lang", "eng")
            Dim pages = Scratch("pages")
            Run("pdftoppm", "-r", "300", "-png", PopplerPw(f), f.FileName, IO.Path.Combine(pages, "pg"))
            Dim list = IO.Path.Combine(pages, "list.txt")
            IO.File.WriteAllLines(list, IO.Directory.GetFiles(pages, "*.png").OrderBy(Function(p) p, StringComparer.Ordinal))
            Run("tesseract", list, OutFile(""), "-l", lang, format)
        End Sub

        ''' <summary>Size in points of the first page, from pdfinfo.</summary>
        Public Function PageSize(f As FileMetaInfo) As Double()
            Dim m = Text.RegularExpressions.Regex.Match(Run("pdfinfo", PopplerPw(f), f.FileName), "Page size:\s+([\d.]+) x ([\d.]+)")
            If Not m.Success Then Return {595, 842}
            Return {Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture), Double.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)}
        End Function
    End Class

    ''' <summary>
    ''' Maps the task's action name (any case) to the action; anything else is none.
    ''' </summary>
    Public Class Actions
        Public Enum enumActionType
            none = 0
            PdfToWord
            PdfToPPT
            PdfToExcel
            PdfToHtml
            PdfToText
            PdfToImage
            MergePDF
            ImageToPDF
            SplitPDF
            CompressPDF
            UnlockPDF
            ProtectPDF
            RotatePDF
            WordToPdf
            PptToPDF
            ExcelToPDF
            WatermarkPDF
            StampPDF
            EditPDF
            OCRPDFTxt
            OCRPDFPdf
            ExtractPDFResource
            CadToPDF
        End Enum

        Public Shared Function GetActionType(name As String) As enumActionType
            Dim match = [Enum].GetNames(GetType(enumActionType)).FirstOrDefault(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            Return If(match Is Nothing, enumActionType.none, DirectCast([Enum].Parse(GetType(enumActionType), match), enumActionType))
        End Function
    End Class

End Namespace
