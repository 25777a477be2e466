Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs the actions through the app as the page does (start-task, then query-task until the task
''' ends) on inputs made here at run time, and checks that the outputs hold the inputs' content.
''' </summary>
<Collection("App")>
Public Class TaskTests
    Implements IDisposable

    ''' <summary>
    ''' The shared fixture through which every task is started and queried.
    ''' </summary>
    Private ReadOnly m_app As AppFixture
    ''' <summary>
    ''' Eight hex characters added to each input name, so the names differ from one test instance to
    ''' the next.
    ''' </summary>
    Private ReadOnly m_tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' A temporary input folder for this test instance, removed with all its files in Dispose.
    ''' </summary>
    Private ReadOnly m_dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "tasktests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Paths of outputs to delete in Dispose, added by Outputs and by the return-id test.
    ''' </summary>
    Private ReadOnly m_outputs As New List(Of String)

    Public Sub New(app As AppFixture)
        m_app = app
        IO.Directory.CreateDirectory(m_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each output is deleted on its own and failures are ignored, so one missing file does not
        ' stop the rest or the folder's removal.
        For Each f In m_outputs
            Try
                IO.File.Delete(f)
            Catch
            End Try
        Next
        IO.Directory.Delete(m_dir, True)
    End Sub

#Region "Helpers"
    ''' <summary>Runs a tool and returns its standard output.</summary>
    Private Shared Function Tool(name As String, ParamArray args As String()) As String
        ' Each argument is put in double quotes with backslashes doubled and quotes escaped, so a
        ' path with spaces reaches the tool as one argument; e.g. a"b becomes "a\"b".
        Dim psi As New Diagnostics.ProcessStartInfo(name, String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "\\").Replace("""", "\""") & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Diagnostics.Process.Start(psi)
            ' Standard error is drained in the background while standard output is read to its
            ' end, so a tool writing much to either pipe cannot block on the other.
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            ' Output is read fully before waiting for the exit.
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function PdfText(path As String) As String
        ' The "-" makes pdftotext write the text to standard output.
        Return Tool("pdftotext", path, "-")
    End Function

    ''' <summary>The text without white space.</summary>
    Private Shared Function Flat(value As String) As String
        ' Every white-space character goes, so "Top Secret" becomes "TopSecret" however the tool
        ' spaced or broke it.
        Return Text.RegularExpressions.Regex.Replace(value, "\s", "")
    End Function

    Private Shared Function Pages(path As String) As Integer
        ' qpdf prints the page count followed by a line break, which Trim removes before the
        ' conversion.
        Return CInt(Tool("qpdf", "--show-npages", path).Trim())
    End Function

    ''' <summary>A fresh path in the input folder; the name gets this test's tag.</summary>
    Private Function InputPath(name As String) As String
        ' E.g. "quokka.docx" becomes "quokka-<tag>.docx" inside m_dir.
        Return IO.Path.Combine(m_dir, IO.Path.GetFileNameWithoutExtension(name) & "-" & m_tag & IO.Path.GetExtension(name))
    End Function

    ''' <summary>A PDF with one line of text per page (Ghostscript).</summary>
    Private Function MakePdf(name As String, ParamArray lines As String()) As String
        Dim path = InputPath(name & ".pdf")
        ' A PostScript program that draws each line at (72, 700) and ends the page after it, so
        ' "Alpha", "Bravo" gives a two-page PDF.
        Dim program = "/Helvetica findfont 32 scalefont setfont " & String.Concat(lines.Select(Function(l) $"72 700 moveto ({l}) show showpage "))
        ' -dBATCH and -dNOPAUSE let Ghostscript run the program given with -c and exit without
        ' prompting.
        Tool("gs", "-q", "-dNOPAUSE", "-dBATCH", "-sDEVICE=pdfwrite", "-sOutputFile=" & path, "-c", program)
        Return path
    End Function

    ''' <summary>
    ''' With noise the image is random bytes, which compress poorly; without it, a white picture
    ''' with a navy rectangle.
    ''' </summary>
    Private Function MakeImage(name As String, width As Integer, height As Integer, Optional noise As Boolean = False) As String
        Dim path = InputPath(name & ".png")
        Using bmp As New Drawing.Bitmap(width, height, Drawing.Imaging.PixelFormat.Format24bppRgb)
            If noise Then
                Dim data = bmp.LockBits(New Drawing.Rectangle(0, 0, width, height), Drawing.Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
                ' Stride times height covers every row including any padding at its end.
                Dim bytes(data.Stride * height - 1) As Byte
                ' Seed 1 gives the same noise every run, so the file size is the same each time.
                Dim random As New Random(1)
                random.NextBytes(bytes)
                Runtime.InteropServices.Marshal.Copy(bytes, 0, data.Scan0, bytes.Length)
                bmp.UnlockBits(data)
            Else
                Using g = Drawing.Graphics.FromImage(bmp)
                    g.Clear(Drawing.Color.White)
                    ' The rectangle is centred and half each side: for 400×200 it is 200×100 at
                    ' (100, 50).
                    g.FillRectangle(Drawing.Brushes.Navy, width \ 4, height \ 4, width \ 2, height \ 2)
                End Using
            End If
            bmp.Save(path, Drawing.Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    ''' <summary>An encrypted copy (user password "pw") of a PDF.</summary>
    Private Function Encrypt(pdf As String) As String
        ' Always named "locked", so each test can make one encrypted copy.
        Dim path = InputPath("locked.pdf")
        ' The user password is "pw" and the owner password "owner", with a 256-bit key; the "--"
        ' ends the encryption options.
        Tool("qpdf", "--encrypt", "pw", "owner", "256", "--", pdf, path)
        Return path
    End Function

    ''' <summary>Starts the task with the files as the page does and waits until it ends.</summary>
    Private Function RunTask(action As String, files As String(), Optional args As Object = Nothing, Optional password As String = "") As JObject
        ' Polls every 100 ms while the task is "checking" or "working", and returns it in whatever
        ' state it ends.
        Dim id = StartTask(action, files, args, password)
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do
            Dim task = Query(id)
            Dim state = task.Value(Of String)("state_desc")
            If state <> "checking" AndAlso state <> "working" Then Return task
            ' Fails after 60 s, naming the action and the state it is stuck in.
            Assert.True(watch.Elapsed.TotalSeconds < 60, $"{action} still {state}")
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Private Function StartTask(action As String, files As String(), Optional args As Object = Nothing, Optional password As String = "") As String
        ' A fresh id each time, so tasks of earlier tests are never queried by mistake.
        Dim id = "task-" & Guid.NewGuid().ToString("N")
        ' Each file is registered as if dropped on the page, and its file id goes in with the one
        ' password for all files; no files gives an empty list.
        Dim refs = files.Select(Function(f) New With {.file_id = FileManager.Add(f, FileManager.enumAddedBy.DragDrop), .password = password}).ToArray()
        ' Args default to an empty object, so a task always gets one.
        m_app.Invoke("start-task", New With {.task_id = id, .action = action, .files = refs, .args = If(args, New JObject())})
        Return id
    End Function

    Private Function Query(id As String) As JObject
        ' The data part of query-task's envelope is the task's own state.
        Return CType(m_app.Invoke("query-task", New With {.task_id = id})("data"), JObject)
    End Function

    ''' <summary>The output paths of a task that must have succeeded.</summary>
    Private Function Outputs(task As JObject) As String()
        ' A task that did not succeed fails here, with the whole task in the message.
        Assert.True(task.Value(Of String)("state_desc") = "success", task.ToString())
        ' "files" is written just after the state.
        For i = 1 To 50
            If task("files") IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
            task = Query(task.Value(Of String)("task_id"))
        Next
        ' Each entry is a path, or a file id when return-id is set.
        Dim files = task("files").Select(Function(t) t.ToString()).ToArray()
        ' Kept so Dispose deletes them.
        m_outputs.AddRange(files)
        Return files
    End Function

    Private Shared Sub AssertFailed(task As JObject, state As String, message As String)
        ' A refused task must have the given state, a message containing the given words and no
        ' "files".
        Assert.Equal(state, task.Value(Of String)("state_desc"))
        Assert.Contains(message, task("exception")?.Value(Of String)("Message"))
        Assert.Null(task("files"))
    End Sub
#End Region

    <Theory>
    <InlineData("PdfToWord", ".docx", "word/document.xml")>
    <InlineData("PdfToPPT", ".pptx", "ppt/slides/slide1.xml")>
    <InlineData("PdfToExcel", ".xlsx", "xl/sharedStrings.xml")>
    <InlineData("PdfToHtml", ".html", "")>
    <InlineData("PdfToText", ".txt", "")>
    Public Sub PdfBecomesADocumentWithItsText(action As String, ext As String, zipEntry As String)
        ' One line with a wide gap between its two words, so each word can end up in a place of
        ' its own.
        Dim out = Outputs(RunTask(action, {MakePdf("table", "Quokka          Wombat")})).Single()
        Assert.Equal(ext, IO.Path.GetExtension(out))
        ' The Office formats are zip packages, so unzip -p prints the entry that holds the text;
        ' HTML and text outputs are read directly.
        Dim content = If(zipEntry = "", IO.File.ReadAllText(out), Tool("unzip", "-p", out, zipEntry))
        Assert.Contains("Quokka", content)
        Assert.Contains("Wombat", content)
        ' The spreadsheet has the two columns in cells of their own.
        If ext = ".xlsx" Then Assert.Contains(">Quokka<", content)
    End Sub

    <Fact>
    Public Sub PdfToImageDrawsEveryPage()
        ' Two pages give two images, and reading the second one with tesseract finds the second
        ' page's word.
        Dim images = Outputs(RunTask("PdfToImage", {MakePdf("pages", "Alpha", "Bravo")}))
        Assert.Equal(2, images.Length)
        Assert.Contains("Bravo", Tool("tesseract", images(1), "stdout"))
    End Sub

    <Fact>
    Public Sub MergeJoinsAllPagesInOrder()
        ' Two inputs of two and one pages give one file of three pages.
        Dim out = Outputs(RunTask("MergePDF", {MakePdf("first", "Alpha", "Bravo"), MakePdf("second", "Charlie")})).Single()
        Assert.Equal(3, Pages(out))
        Dim text = PdfText(out)
        ' Each word's position must come after the one before it in the extracted text.
        Assert.True(text.IndexOf("Alpha") < text.IndexOf("Bravo") AndAlso text.IndexOf("Bravo") < text.IndexOf("Charlie"), text)
    End Sub

    <Fact>
    Public Sub ImagesBecomeOnePdfWithAPageEach()
        ' Two images of different sizes, one page each.
        Dim out = Outputs(RunTask("ImageToPDF", {MakeImage("wide", 400, 200), MakeImage("small", 300, 150)})).Single()
        Assert.Equal(2, Pages(out))
        Dim list = Tool("pdfimages", "-list", out)
        ' In pdfimages' list the columns are page, image number, type, width and height: page 1
        ' holds image 0 at 400×200 and page 2 image 1 at 300×150, so sizes and order are kept.
        Assert.Matches("(?m)^\s+1\s+0\s+image\s+400\s+200\s", list)
        Assert.Matches("(?m)^\s+2\s+1\s+image\s+300\s+150\s", list)
    End Sub

    <Fact>
    Public Sub SplitCutsIntoFilesOfGivenPages()
        ' Three pages at two per file give two files, of 2 and 1 pages.
        Dim parts = Outputs(RunTask("SplitPDF", {MakePdf("three", "Alpha", "Bravo", "Charlie")}, New With {.pages_per_file = 2}))
        Assert.Equal({2, 1}, parts.Select(AddressOf Pages).ToArray())
        ' The second part holds the last page.
        Assert.Contains("Charlie", PdfText(parts(1)))
    End Sub

    <Fact>
    Public Sub CompressKeepsTheTextAndHoldsFilesOver1MiB()
        ' A small PDF comes through with its text intact.
        Dim out = Outputs(RunTask("CompressPDF", {MakePdf("small", "Alpha")})).Single()
        Assert.Contains("Alpha", PdfText(out))

        ' ChangeExtension turns the PNG's path into a PDF path beside it, which img2pdf then
        ' writes.
        Dim big = IO.Path.ChangeExtension(MakeImage("noise", 700, 700, noise:=True), ".pdf")
        Tool("img2pdf", IO.Path.ChangeExtension(big, ".png"), "-o", big)
        ' 700×700 random pixels at 3 bytes each are 1,470,000 bytes and hardly compress, so the
        ' PDF passes 1024×1024 = 1,048,576 bytes.
        Assert.True(New IO.FileInfo(big).Length > 1024 * 1024)
        ' The file is marked cmp_too_large, which fails the task as an invalid input.
        AssertFailed(RunTask("CompressPDF", {big}), "failed_invalid_file", "invalid")
    End Sub

    <Theory>
    <InlineData("ProtectPDF")>
    <InlineData("UnlockPDF")>
    Public Sub LicenceCheckRefusesProtectAndUnlock(action As String)
        ' The task ends in "cmp_too_large" at progress 0, so no work was done on the file.
        Dim task = RunTask(action, {MakePdf("doc", "Alpha")}, New With {.password = "pw"})
        Assert.Equal("cmp_too_large", task.Value(Of String)("state_desc"))
        Assert.Equal(0, task.Value(Of Integer)("progress"))
    End Sub

    <Fact>
    Public Sub RotateTurnsTheChosenPages()
        ' Only page 1 of the two is turned by 90 degrees.
        Dim out = Outputs(RunTask("RotatePDF", {MakePdf("turn", "Alpha", "Bravo")}, New With {.angle = 90, .pages = "1"})).Single()
        ' pdfinfo -l 2 lists each page up to 2 with its rotation.
        Dim info = Tool("pdfinfo", "-l", "2", out)
        Assert.Matches("Page\s+1 rot:\s+90", info)
        Assert.Matches("Page\s+2 rot:\s+0", info)
    End Sub

    <Theory>
    <InlineData("WordToPdf", ".docx")>
    <InlineData("PptToPDF", ".pptx")>
    <InlineData("ExcelToPDF", ".xlsx")>
    <InlineData("CadToPDF", ".dxf")>
    Public Sub DocumentsBecomePdfWithTheirText(action As String, ext As String)
        Dim input = InputPath("quokka" & ext)
        If ext = ".dxf" Then
            ' DXF group codes and values alternate: a header with the version and extents, then
            ' one TEXT entity of height 10 whose string is "Quokka".
            Dim codes = {"0", "SECTION", "2", "HEADER", "9", "$ACADVER", "1", "AC1009", "9", "$EXTMIN", "10", "0.0", "20", "0.0",
                         "9", "$EXTMAX", "10", "100.0", "20", "20.0", "0", "ENDSEC", "0", "SECTION", "2", "ENTITIES",
                         "0", "TEXT", "8", "0", "10", "0.0", "20", "0.0", "30", "0.0", "40", "10.0", "1", "Quokka", "0", "ENDSEC", "0", "EOF"}
            ' Lines at even index are group codes, padded left to three characters, e.g. "0"
            ' becomes "  0".
            IO.File.WriteAllLines(input, codes.Select(Function(c, i) If(i Mod 2 = 0, c.PadLeft(3), c)))
        Else
            ' The input is made with soffice from a text, a CSV or a PDF.
            Dim source = If(ext = ".pptx", MakePdf("quokka", "Quokka"), IO.Path.ChangeExtension(input, If(ext = ".docx", ".txt", ".csv")))
            ' As CSV, "Quokka,12" gives two cells; as text, one line.
            If ext <> ".pptx" Then IO.File.WriteAllText(source, "Quokka,12")
            ' soffice gets a profile of its own in m_dir and writes into m_dir under the source's
            ' base name; e.g. MakePdf("quokka") gives quokka-<tag>.pdf, converted to
            ' quokka-<tag>.pptx, which is the input path.
            Tool("soffice", "--headless", "-env:UserInstallation=" & New Uri(IO.Path.Combine(m_dir, "profile")).AbsoluteUri,
                 If(ext = ".pptx", "--infilter=impress_pdf_import", "--norestore"), "--convert-to", ext.Substring(1), "--outdir", m_dir, source)
        End If
        ' Checks that the conversion made the file the task is run on.
        Assert.True(IO.File.Exists(input))
        Dim out = Outputs(RunTask(action, {input})).Single()
        ' Impress's PDF import may cut words into pieces.
        Assert.Contains("Quokka", Flat(PdfText(out)))
    End Sub

    <Theory>
    <InlineData("WatermarkPDF")>
    <InlineData("StampPDF")>
    Public Sub StampTextGoesOnEveryPage(action As String)
        Dim out = Outputs(RunTask(action, {MakePdf("memo", "Alpha", "Bravo")}, New With {.text = "Top Secret"})).Single()
        Assert.Equal(2, Pages(out))
        For page = 1 To 2
            ' A slanted watermark comes out letter by letter: read in drawing order, without spaces.
            Dim text = Flat(Tool("pdftotext", "-raw", "-f", page.ToString(), "-l", page.ToString(), out, "-"))
            Assert.Contains("TopSecret", text)
            Assert.Contains(If(page = 1, "Alpha", "Bravo"), text)
        Next
    End Sub

    <Fact>
    Public Sub EditKeepsAndReordersPages()
        ' "3,1" keeps page 3 then page 1 and drops page 2.
        Dim out = Outputs(RunTask("EditPDF", {MakePdf("edit", "Alpha", "Bravo", "Charlie")}, New With {.pages = "3,1"})).Single()
        Assert.Equal(2, Pages(out))
        Dim text = PdfText(out)
        Assert.DoesNotContain("Bravo", text)
        Assert.True(text.IndexOf("Charlie") < text.IndexOf("Alpha"), text)
    End Sub

    <Theory>
    <InlineData("OCRPDFTxt", ".txt")>
    <InlineData("OCRPDFPdf", ".pdf")>
    Public Sub OcrReadsTheTextOfScannedPages(action As String, ext As String)
        ' A scan: the pages as pictures only, without text.
        Dim scan = InputPath("scan.pdf")
        ' At 100 dpi, pdftoppm writes the two pages as scan-1.png and scan-2.png in m_dir.
        Tool("pdftoppm", "-r", "100", "-png", MakePdf("printed", "Alpha", "Bravo Charlie"), IO.Path.Combine(m_dir, "scan"))
        ' img2pdf puts the two pictures into a PDF that has no text layer.
        Tool("img2pdf", IO.Path.Combine(m_dir, "scan-1.png"), IO.Path.Combine(m_dir, "scan-2.png"), "-o", scan)
        ' Proves there is no text to read without OCR.
        Assert.DoesNotContain("Bravo", PdfText(scan))

        ' Each OCR action has its own counter in user_info, which must rise by exactly one.
        Dim counter = "run_task_count_" & If(ext = ".txt", "ocr_txt", "ocr_pdf")
        Dim before = m_app.Invoke("get-app-info")("data")("user_info").Value(Of Integer)(counter)
        Dim out = Outputs(RunTask(action, {scan})).Single()
        Assert.Equal(ext, IO.Path.GetExtension(out))
        Assert.Contains("Bravo Charlie", If(ext = ".txt", IO.File.ReadAllText(out), PdfText(out)))
        Assert.Equal(before + 1, m_app.Invoke("get-app-info")("data")("user_info").Value(Of Integer)(counter))
    End Sub

    <Fact>
    Public Sub ExtractGivesTheEmbeddedImages()
        Dim pdf = InputPath("photo.pdf")
        Tool("img2pdf", MakeImage("photo", 300, 150), "-o", pdf)
        ' The embedded 300×150 image must come out at that size.
        Using img = Drawing.Image.FromFile(Outputs(RunTask("ExtractPDFResource", {pdf})).Single())
            Assert.Equal(New Drawing.Size(300, 150), img.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ActionNamesMatchInAnyCaseAndOthersAreInvalid()
        Dim pdf = MakePdf("name", "Alpha")
        ' The lower-case name runs the same action as PdfToText.
        Assert.Contains("Alpha", IO.File.ReadAllText(Outputs(RunTask("pdftotext", {pdf})).Single()))
        ' A name that matches no action fails with a message about the action name.
        AssertFailed(RunTask("PdfToMp3", {pdf}), "failed_action_invalid", "action name")
    End Sub

    <Fact>
    Public Sub InputsAreChecked()
        ' No files fails before any work is done.
        AssertFailed(RunTask("PdfToText", {}), "failed_invalid_file", "no input file")
        Dim broken = InputPath("broken.pdf")
        IO.File.WriteAllText(broken, "not a PDF")
        ' Text with a .pdf extension is refused as invalid.
        AssertFailed(RunTask("PdfToText", {broken}), "failed_invalid_file", "invalid")
        ' An encrypted PDF opens with its password only.
        Dim locked = Encrypt(MakePdf("secret", "Alpha"))
        ' Without its password the encrypted PDF is refused; with "pw" it converts.
        AssertFailed(RunTask("PdfToText", {locked}), "failed_invalid_file", "invalid")
        Assert.Contains("Alpha", IO.File.ReadAllText(Outputs(RunTask("PdfToText", {locked}, password:="pw")).Single()))
    End Sub

    <Theory>
    <InlineData("StampPDF", "text")>
    <InlineData("WatermarkPDF", "text")>
    <InlineData("EditPDF", "pages")>
    Public Sub MissingRequiredArgFails(action As String, arg As String)
        ' The message must hold the missing argument's name in double quotes, e.g. "text".
        AssertFailed(RunTask(action, {MakePdf("noarg", "Alpha")}), "failed", $"""{arg}""")
    End Sub

    <Fact>
    Public Sub StopTaskStopsARunningTask()
        ' Forty pages of OCR keep the task working long enough to be stopped.
        Dim id = StartTask("OCRPDFPdf", {MakePdf("long", Enumerable.Repeat("Alpha", 40).ToArray())})
        Dim watch = Diagnostics.Stopwatch.StartNew()
        ' Polls every 50 ms for up to 30 s until the task is working.
        While Query(id).Value(Of String)("state_desc") <> "working"
            Assert.True(watch.Elapsed.TotalSeconds < 30)
            Threading.Thread.Sleep(50)
        End While
        ' stop-task's answer must already show "stopped".
        Dim stopped = CType(m_app.Invoke("stop-task", New With {.task_id = id})("data"), JObject)
        Assert.Equal("stopped", stopped.Value(Of String)("state_desc"))
        ' After 1.5 s the task must still be stopped and have no outputs.
        Threading.Thread.Sleep(1500)
        Dim task = Query(id)
        Assert.Equal("stopped", task.Value(Of String)("state_desc"))
        Assert.Null(task("files"))
    End Sub

    <Fact>
    Public Sub ReturnIdGivesFileIdsOfTheOutputs()
        ' A dictionary because "return-id" has a hyphen, which an anonymous type's member name
        ' cannot hold.
        Dim args = New Dictionary(Of String, Object) From {{"return-id", "1"}}
        Dim ids = Outputs(RunTask("SplitPDF", {MakePdf("ids", "Alpha", "Bravo")}, args))
        Assert.Equal(2, ids.Length)
        For Each id In ids
            Dim info = m_app.Invoke("get-file-info", New With {.file_id = id})("data")("info")
            ' The real paths are kept for Dispose, since Outputs recorded ids here.
            m_outputs.Add(info.Value(Of String)("full_name"))
            Assert.True(IO.File.Exists(info.Value(Of String)("full_name")), id)
            ' Each of the two parts of a two-page PDF has one page.
            Assert.Equal(1, info("extra_info").Value(Of Integer)("pages"))
        Next
    End Sub
End Class
