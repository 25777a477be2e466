' Stand-in for the maker's PDF library (core types), handing the work to Debian's tools.

Namespace ZenvitorPDFUtils

    ''' <summary>
    ''' States of files, tasks and downloads. none (0) is neither success nor a failure, so a file
    ''' that was never checked does not pass; OK is the same value as success.
    ''' </summary>
    Public Enum EnumState
        none = 0
        ' OK comes first on purpose: for a value with two names ToString gives the one its binary
        ' search meets, and in this order that is success (the tasks' state_desc).
        OK = 1
        success = 1
        failed = 2
        checking = 3
        working = 4
        stopped = 5
        Start = 6
        Progress = 7
        Finished = 8
        cmp_too_large = 9
        failed_invalid_file = 10
        failed_action_invalid = 11
    End Enum

    ''' <summary>
    ''' quality and speed pick the Ghostscript preset of CompressPDF; the others convert alike.
    ''' </summary>
    Public Enum enumConvertPriority
        quality = 0
        speed = 1
        AccurateFirstFailedDirect = 2
    End Enum

    Public Enum EnumFileType
        none = 0
        pdf
        word
        ppt
        excel
        image
        cad
    End Enum

    ''' <summary>
    ''' App settings the app hands in before each task. The stand-in keeps them only: it adds no
    ''' pages or links to the outputs.
    ''' </summary>
    Public Class Settings
        Public Shared AppLanguageCode As String = "en"
        Public Shared AppPurchaseUrl As String = String.Empty
        Public Shared AppCouponPurchaseUrl As String = String.Empty
        Public Shared AppActivated As Boolean = False
        Public Shared AppendAdsPage As Boolean = True
    End Class

    ''' <summary>
    ''' OCR to a searchable PDF: pages drawn with pdftoppm, recognised by tesseract (task arg
    ''' "lang", default eng), which writes the image pages with their hidden text layer.
    ''' </summary>
    Public Class OCR2
        Inherits Processors.Processor(Of OCR2)

        Friend Overrides Sub Work(job As Processors.Job, files As Processors.FileMetaInfo())
            job.Ocr(files(0), "pdf")
        End Sub
    End Class

End Namespace
