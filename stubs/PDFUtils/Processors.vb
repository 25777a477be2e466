' Stand-in for the maker's PDF library (the processors), handing each job to Debian's tools:
' LibreOffice (soffice), poppler-utils, qpdf, Ghostscript, img2pdf and tesseract.

Namespace ZenvitorPDFUtils.Processors

    ''' <summary>soffice with Writer's PDF import -> docx.</summary>
    Public Class PdfToWord
        Inherits Processor(Of PdfToWord)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Office(job.Plain(files(0)), "docx", "writer_pdf_import")
        End Sub
    End Class

    ''' <summary>soffice with Impress's PDF import -> pptx.</summary>
    Public Class PdfToPPT
        Inherits Processor(Of PdfToPPT)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Office(job.Plain(files(0)), "pptx", "impress_pdf_import")
        End Sub
    End Class

    ''' <summary>
    ''' pdftotext -layout; each line split into cells on runs of 2+ spaces, written as CSV, which
    ''' soffice turns into xlsx.
    ''' </summary>
    Public Class PdfToExcel
        Inherits Processor(Of PdfToExcel)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim layout = job.Run("pdftotext", "-layout", "-enc", "UTF-8", job.PopplerPw(files(0)), files(0).FileName, "-")
            Dim rows = layout.Replace(vbFormFeed, "").Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Trim() <> "").
                Select(Function(l) String.Join(",", Text.RegularExpressions.Regex.Split(l.Trim(), "\s{2,}").Select(Function(c) """" & c.Replace("""", """""") & """")))
            Dim csv = IO.Path.Combine(job.Scratch("csv"), job.Stem & ".csv")
            IO.File.WriteAllLines(csv, rows, New Text.UTF8Encoding(False))
            job.Office(csv, "xlsx", "CSV:44,34,76")
        End Sub
    End Class

    ''' <summary>pdftohtml -s -noframes, images inlined as data URLs -> one html file.</summary>
    Public Class PdfToHtml
        Inherits Processor(Of PdfToHtml)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Run("pdftohtml", "-s", "-noframes", "-q", "-dataurls", job.PopplerPw(files(0)), files(0).FileName, job.OutFile(""))
        End Sub
    End Class

    ''' <summary>pdftotext (UTF-8).</summary>
    Public Class PdfToText
        Inherits Processor(Of PdfToText)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Run("pdftotext", "-enc", "UTF-8", job.PopplerPw(files(0)), files(0).FileName, job.OutFile(".txt"))
        End Sub
    End Class

    ''' <summary>pdftoppm at 150 dpi: one image per page (&lt;name&gt;-&lt;page&gt;.png), all pages or PageRange ("1", "2-4", "1,3").</summary>
    Public Class PdfToImage
        Inherits Processor(Of PdfToImage)

        Public Enum OutputType
            Png
            Jpeg
        End Enum

        Public Shadows Class Options
            Inherits BaseOptions
            Public Property OutputType As PdfToImage.OutputType = PdfToImage.OutputType.Png
            Public Property PageRange As String
        End Class

        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim o = TryCast(job.Options, Options)
            Dim format = If(o IsNot Nothing AndAlso o.OutputType = OutputType.Jpeg, "-jpeg", "-png")
            For Each part In If(o?.PageRange, "").Replace(" ", "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).DefaultIfEmpty("")
                Dim range = part.Split("-"c)
                Dim limits = If(part = "", {}, {"-f", range(0), "-l", range(range.Length - 1)})
                job.Run("pdftoppm", format, "-r", "150", limits, job.PopplerPw(files(0)), files(0).FileName, job.OutFile(""))
            Next
        End Sub
    End Class

    ''' <summary>qpdf --empty --pages (all inputs, in order) -> one PDF named after the first.</summary>
    Public Class MergePDF
        Inherits Processor(Of MergePDF)
        Friend Overrides ReadOnly Property JoinsInputs As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim pages = files.SelectMany(Function(f) {f.FileName}.Concat(job.QpdfPw(f))).ToArray()
            job.Run("qpdf", "--empty", "--pages", pages, "--", job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>img2pdf (all inputs, one page each) -> one PDF named after the first.</summary>
    Public Class ImageToPDF
        Inherits Processor(Of ImageToPDF)
        Friend Overrides ReadOnly Property JoinsInputs As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Run("img2pdf", files.Select(Function(f) f.FileName).ToArray(), "-o", job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>qpdf --split-pages=N (task arg pages_per_file, default 1) -> &lt;name&gt;-&lt;pages&gt;.pdf.</summary>
    Public Class SplitPDF
        Inherits Processor(Of SplitPDF)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim n = job.IntArg("pages_per_file", 1)
            If n < 1 Then Throw New ArgumentException("The task arg ""pages_per_file"" must be 1 or more")
            job.Run("qpdf", job.QpdfPw(files(0)), "--split-pages=" & n, files(0).FileName, job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>
    ''' Ghostscript pdfwrite with /ebook (quality) or /screen (speed); the input is kept as it is
    ''' when that comes out smaller.
    ''' </summary>
    Public Class CompressPDF
        Inherits Processor(Of CompressPDF)

        ''' <summary>The compression engine the app prints at start.</summary>
        Public Class APDCMPSDK
            Public Shared ReadOnly Property Instance As New APDCMPSDK()
            Public Overrides Function ToString() As String
                Return "PDF compression: Ghostscript pdfwrite (gs)"
            End Function
        End Class

        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim f = files(0)
            Dim out = job.OutFile(".pdf")
            Dim preset = If(job.Options.ConvertPriority = enumConvertPriority.speed, "/screen", "/ebook")
            job.Run("gs", "-q", "-dNOPAUSE", "-dBATCH", "-dSAFER", "-sDEVICE=pdfwrite", "-dCompatibilityLevel=1.5", "-dPDFSETTINGS=" & preset,
                    If(String.IsNullOrEmpty(f.Password), {}, {"-sPDFPassword=" & job.Secret(f.Password)}), "-sOutputFile=" & out.Replace("%", "%%"), f.FileName)
            If New IO.FileInfo(out).Length >= New IO.FileInfo(f.FileName).Length Then IO.File.Copy(f.FileName, out, True)
        End Sub
    End Class

    ''' <summary>qpdf --decrypt with the input's password.</summary>
    Public Class UnlockPDF
        Inherits Processor(Of UnlockPDF)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Run("qpdf", "--decrypt", job.QpdfPw(files(0)), files(0).FileName, job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>qpdf --encrypt, AES-256; task args password (required), owner_password (default: password).</summary>
    Public Class ProtectPDF
        Inherits Processor(Of ProtectPDF)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim user = job.Secret(job.RequiredArg("password"))
            Dim owner = job.Secret(job.Arg("owner_password", user))
            job.Run("qpdf", job.QpdfPw(files(0)), "--encrypt", user, owner, "256", "--", files(0).FileName, job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>qpdf --rotate; task args angle (90, a multiple of 90, negative turns left), pages (all; "1-3,5").</summary>
    Public Class RotatePDF
        Inherits Processor(Of RotatePDF)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim angle = job.IntArg("angle", 90)
            If angle Mod 90 <> 0 Then Throw New ArgumentException($"The task arg ""angle"" must be a multiple of 90: {angle}")
            Dim pages = job.Arg("pages", "1-z").Replace(" ", "")
            If pages.ToLowerInvariant() = "all" Then pages = "1-z"
            job.Run("qpdf", job.QpdfPw(files(0)), $"--rotate={If(angle < 0, "-", "+")}{Math.Abs(angle)}:{pages}", files(0).FileName, job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>soffice --convert-to pdf (CAD: DXF, which opens in Draw; DWG is not read here).</summary>
    Public MustInherit Class OfficeToPdf(Of T As {BaseProcessor, New})
        Inherits Processor(Of T)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Office(files(0).FileName, "pdf")
        End Sub
    End Class

    Public Class WordToPdf : Inherits OfficeToPdf(Of WordToPdf) : End Class
    Public Class PPTToPDF : Inherits OfficeToPdf(Of PPTToPDF) : End Class
    Public Class ExcelToPDF : Inherits OfficeToPdf(Of ExcelToPDF) : End Class
    Public Class CadToPDF : Inherits OfficeToPdf(Of CadToPDF) : End Class

    ''' <summary>
    ''' Task arg text (required) on a page of the input's size made with gs: a large grey diagonal
    ''' text laid under each page (WatermarkPDF, qpdf --underlay) or a red line at the bottom right
    ''' laid over it (StampPDF, qpdf --overlay).
    ''' </summary>
    Public Class StampPdf
        Inherits Processor(Of StampPdf)

        Public Shadows Class Options
            Inherits BaseOptions
            Public Property ActionType As Actions.enumActionType = Actions.enumActionType.StampPDF
        End Class

        Friend Overrides Function ActionName(options As BaseOptions) As String
            Return If(TryCast(options, Options)?.ActionType, Actions.enumActionType.StampPDF).ToString()
        End Function

        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim watermark = ActionName(job.Options) = Actions.enumActionType.WatermarkPDF.ToString()
            Dim stampText = job.RequiredArg("text")
            ' A PostScript string in Latin-1 (octal escapes); other characters become "?".
            Dim ps = "(" & String.Concat(stampText.Select(Function(c) If(AscW(c) > 255, "?", If(AscW(c) < 32 OrElse AscW(c) > 126 OrElse "()\".Contains(c), "\" & System.Convert.ToString(AscW(c), 8).PadLeft(3, "0"c), c.ToString())))) & ")"
            Dim size = job.PageSize(files(0))
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim w = size(0).ToString(inv), h = size(1).ToString(inv)
            Dim draw = If(watermark,
                $"/F findfont {Math.Max(12, Math.Min(size(0), size(1)) / 10).ToString(inv)} scalefont setfont {w} 2 div {h} 2 div translate 45 rotate 0.7 setgray {ps} dup stringwidth pop 2 div neg 0 moveto show",
                $"/F findfont 18 scalefont setfont 0.85 0 0 setrgbcolor {ps} dup stringwidth pop {w} exch sub 36 sub 36 moveto show")
            Dim program = IO.Path.Combine(job.Scratch("stamp"), "stamp.ps")
            IO.File.WriteAllText(program, $"<< /PageSize [{w} {h}] >> setpagedevice " &
                "/Helvetica findfont dup length dict begin {1 index /FID ne {def} {pop pop} ifelse} forall /Encoding ISOLatin1Encoding def currentdict end /F exch definefont pop " &
                draw & " showpage", Text.Encoding.ASCII)
            Dim page = IO.Path.ChangeExtension(program, ".pdf")
            job.Run("gs", "-q", "-dNOPAUSE", "-dBATCH", "-dSAFER", "-sDEVICE=pdfwrite", "-sOutputFile=" & page.Replace("%", "%%"), program)
            job.Run("qpdf", job.QpdfPw(files(0)), files(0).FileName, If(watermark, "--underlay", "--overlay"), page, "--repeat=1", "--", job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>qpdf --pages with task arg pages (required, e.g. "3,1-2"): keeps, drops and reorders pages.</summary>
    Public Class EditPDF
        Inherits Processor(Of EditPDF)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            Dim pages = job.RequiredArg("pages").Replace(" ", "")
            job.Run("qpdf", job.QpdfPw(files(0)), files(0).FileName, "--pages", ".", pages, "--", job.OutFile(".pdf"))
        End Sub
    End Class

    ''' <summary>OCR to text: pages drawn with pdftoppm, read by tesseract (task arg lang, default eng).</summary>
    Public Class OCR
        Inherits Processor(Of OCR)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Ocr(files(0), "txt")
        End Sub
    End Class

    ''' <summary>pdfimages -all: every embedded image in its own format (&lt;name&gt;-000.png ...).</summary>
    Public Class ExtractPDFResource
        Inherits Processor(Of ExtractPDFResource)
        Friend Overrides Sub Work(job As Job, files As FileMetaInfo())
            job.Run("pdfimages", "-all", job.PopplerPw(files(0)), files(0).FileName, job.OutFile(""))
        End Sub
    End Class

    ''' <summary>
    ''' There is no cloud conversion here: this only holds the provider of the client identity the
    ''' app hands in.
    ''' </summary>
    Public Class CloudPDFConvert
        Public Class ClientInfo
            Public brand As String
            Public appName As String
            Public appLangCode As String
            Public appVersion As String
            Public osGuid As String
            Public idToken As String
            Public isActivated As Boolean
            Public isApiToken As Boolean
        End Class

        Public Shared Property GetClientInfo As Func(Of Boolean, ClientInfo)
    End Class

End Namespace
