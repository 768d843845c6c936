' Turns files into plain text for indexing, with one ITextExtractor for each family of extensions:
' PDF, plain text and source files, HTML, and images. Each extractor feeds its text into a
' TextCollector sized by ctx.MaxChars and returns collector.ToResult with a flag that says whether
' OCR contributed. The PDF and plain-text extractors stop reading once the collector refuses more.
' OCR goes through ctx.Ocr only when ctx.OcrEnabled is set and the engine reports itself
' available, and ctx.MaxOcrPages caps it.
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports HtmlAgilityPack

''' <summary>
''' Text extraction for PDF files. Fast path reads the text layer with PdfPig;
''' pages whose text yield is under MinCharsPerPage are treated as likely
''' scanned and added to the OCR page list, which is recognized when the OCR
''' engine is available.
''' </summary>
Public Class PdfExtractor
    Implements ITextExtractor

    Private Shared ReadOnly Exts() As String = {".pdf"}
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    ''' <summary>
    ''' A page whose trimmed text layer has fewer characters than this is queued for OCR. A page
    ''' that yields 12 characters after trimming is queued; one that yields 20 is not.
    ''' </summary>
    Public Const MinCharsPerPage As Integer = 20

    Public Async Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync

        Dim collector As New TextCollector(ctx.MaxChars)
        Dim ocrPages As New List(Of Integer)
        ' The synchronous PdfPig parsing runs on a pool thread. collector and ocrPages are filled
        ' there and read only after the Await completes.
        Await Task.Run(Sub()
                           Using document = PdfDocument.Open(path, Nothing)
                               Dim totalPages = document.NumberOfPages
                               For pageIndex As Integer = 1 To totalPages
                                   ctx.CancellationToken.ThrowIfCancellationRequested()
                                   Dim pageText As String
                                   Try
                                       Dim page = document.GetPage(pageIndex)
                                       pageText = ContentOrderTextExtractor.GetText(page, False)
                                   Catch
                                       ' Some pages fail to parse (damaged xref, odd encoding); treat as empty.
                                       pageText = ""
                                   End Try
                                   If pageText.Trim.Length < MinCharsPerPage Then
                                       ' PdfPig numbers pages from 1, while the OCR document is
                                       ' addressed from 0 here, so PdfPig page 3 is queued as
                                       ' index 2.
                                       ocrPages.Add(pageIndex - 1)
                                   End If
                                   ' Once the collector reports it is full, later pages are
                                   ' neither read nor checked, so the OCR list covers only the
                                   ' pages seen so far.
                                   If Not collector.AppendLine(pageText) Then Exit For
                               Next
                           End Using
                       End Sub, ctx.CancellationToken)

        Dim ocrUsed As Boolean = False
        ' OCR is skipped when the text layer already filled the collector. Recognized text is
        ' appended after all text-layer text, not interleaved in page order.
        If ocrPages.Count > 0 AndAlso Not collector.IsFull AndAlso ctx.OcrEnabled AndAlso
           ctx.Ocr IsNot Nothing AndAlso ctx.Ocr.IsAvailable Then
            Using ocrDoc = Await ctx.Ocr.OpenPdfAsync(path)
                ' Take keeps the first MaxOcrPages queued pages in page order. With pages 0, 4 and
                ' 9 queued and a limit of 2, page 9 is not recognized.
                For Each pageIndex In ocrPages.Take(ctx.MaxOcrPages)
                    Dim txt = Await ocrDoc.RecognizePageAsync(pageIndex, ctx.CancellationToken)
                    ' Set as soon as any page has been recognized, even if that page returned no
                    ' text.
                    ocrUsed = True
                    If Not collector.AppendLine(txt) Then Exit For
                Next
            End Using
        End If

        Return collector.ToResult(ocrUsed)
    End Function
End Class


Public Class PlainTextExtractor
    Implements ITextExtractor

    Private Shared ReadOnly Exts() As String = {".txt", ".csv", ".tsv", ".md", ".log",
                  ".xml", ".json", ".ini", ".cfg", ".conf", ".yaml", ".yml",
                  ".sql", ".ps1", ".psm1", ".bat", ".cmd", ".vb", ".cs", ".js", ".ts",
                  ".py", ".java", ".c", ".cpp", ".h", ".css", ".scss", ".properties",
                  ".reg", ".vbs", ".srt"}
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    Shared Sub New()
        ' Registers the legacy code pages so that the 1252 fallback in DetectEncoding can be
        ' resolved on .NET Core-based runtimes.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Best-effort encoding detection; avoids pulling extra detection libraries.
    ''' </summary>
    Public Shared Function DetectEncoding(path As String) As Encoding
        ' Only the first 64 KiB are examined. Byte order marks are checked first, then the sample
        ' is tested as strict UTF-8.
        Dim sniff As Byte() = New Byte(65535) {}
        Dim n As Integer
        Using fs = System.IO.File.OpenRead(path)
            n = fs.Read(sniff, 0, sniff.Length)
        End Using
        If n >= 3 AndAlso sniff(0) = &HEF AndAlso sniff(1) = &HBB AndAlso sniff(2) = &HBF Then Return New UTF8Encoding(True)
        If n >= 2 AndAlso sniff(0) = &HFF AndAlso sniff(1) = &HFE Then Return Encoding.Unicode
        If n >= 2 AndAlso sniff(0) = &HFE AndAlso sniff(1) = &HFF Then Return Encoding.BigEndianUnicode
        ' When the 64 KiB buffer is full, the file may continue past it, so the decoder is not
        ' flushed: a multi-byte UTF-8 sequence cut at the buffer edge would otherwise fail strict
        ' decoding.
        Try
            Dim strict As New UTF8Encoding(False, True)
            ' The last argument flushes only when the file was shorter than the buffer. A 100-byte
            ' file gives n = 100 < 65536, so an incomplete trailing sequence there counts as an
            ' error.
            strict.GetDecoder().GetCharCount(sniff, 0, n, n < sniff.Length)
            Return New UTF8Encoding(False)
        Catch ex As DecoderFallbackException
            ' Any invalid UTF-8 sequence in the sample selects code page 1252.
            Return Encoding.GetEncoding(1252)
        End Try
    End Function

    Public Async Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync

        Dim enc = DetectEncoding(path)
        Dim collector As New TextCollector(ctx.MaxChars)

        ' The True argument lets a byte order mark in the file override enc.
        Using sr As New System.IO.StreamReader(path, enc, True)
            Dim buf(16383) As Char
            While True
                ctx.CancellationToken.ThrowIfCancellationRequested()
                Dim read = Await sr.ReadAsync(buf, 0, buf.Length)
                If read = 0 Then Exit While
                ' Chunks are appended as they are read. A refusal from the collector ends reading
                ' early rather than draining the file.
                If Not collector.Append(New String(buf, 0, read)) Then Exit While
            End While
        End Using

        Return collector.ToResult(False)
    End Function
End Class


Public Class HtmlExtractor
    Implements ITextExtractor

    Private Shared ReadOnly Exts() As String = {".htm", ".html", ".xhtml", ".mht"}
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    ''' <summary>
    ''' Newlines are left out of the class so that the breaks inserted before block elements survive
    ''' whitespace collapsing.
    ''' </summary>
    Private Shared ReadOnly Whitespace As New Regex("[ \t\r\f]+", RegexOptions.Compiled)
    ''' <summary>
    ''' Collapses any run of lines that hold only whitespace into one newline, so "a\n \n\nb"
    ''' becomes "a\nb".
    ''' </summary>
    Private Shared ReadOnly BlankLines As New Regex("\n\s*\n+", RegexOptions.Compiled)

    ''' <summary>
    ''' SelectNodes yields Nothing rather than an empty collection when nothing matches. Copying the
    ''' matches to a list also lets callers remove or insert nodes while looping.
    ''' </summary>
    Private Shared Function Nodes(doc As HtmlDocument, xpath As String) As List(Of HtmlNode)
        Dim coll = doc.DocumentNode.SelectNodes(xpath)
        If coll Is Nothing Then Return New List(Of HtmlNode)
        Return coll.ToList
    End Function

    ''' <summary>
    ''' Mutates doc. Script-like nodes are removed and newline text nodes are inserted before
    ''' InnerText is read.
    ''' </summary>
    Public Shared Function HtmlToText(doc As HtmlDocument) As String
        For Each n In Nodes(doc, "//script|//style|//noscript|//template")
            n.Remove()
        Next
        ' Inserts a line break before every block-level node
        ' ensuring the text content retains its formatting
        For Each n In Nodes(doc, "//br|//p|//div|//li|//tr|//h1|//h2|//h3|//h4|//h5|//h6")
            ' The null-conditional skips nodes that have no parent.
            n.ParentNode?.InsertBefore(doc.CreateTextNode(vbLf), n)
        Next
        ' InnerText can still hold entities such as &amp;, so they are decoded before whitespace
        ' is normalised.
        Dim text = HtmlEntity.DeEntitize(doc.DocumentNode.InnerText)
        text = Whitespace.Replace(text, " ")
        Return BlankLines.Replace(text, vbLf).Trim()
    End Function

    Public Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync
        Return Task.Run(Function()
                            Dim doc As New HtmlDocument
                            ' The whole document is converted before its text reaches the
                            ' collector, so MaxChars does not limit the parsing work.
                            doc.DetectEncodingAndLoad(path, True)
                            Dim collector As New TextCollector(ctx.MaxChars)
                            collector.Append(HtmlToText(doc))
                            Return collector.ToResult(False)
                        End Function, ctx.CancellationToken)
    End Function
End Class

Public Class ImageOcrExtractor
    Implements ITextExtractor

    Private Shared ReadOnly Exts() As String = {".jpg", ".jpeg", ".png", ".tif", ".tiff", ".bmp", ".gif"}
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    Public Async Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync
        ' Returns Nothing, not an empty result, when OCR cannot run.
        If Not ctx.OcrEnabled OrElse ctx.Ocr Is Nothing OrElse Not ctx.Ocr.IsAvailable Then Return Nothing
        Dim text = Await ctx.Ocr.RecognizeImageFileAsync(path, ctx.MaxOcrPages, ctx.CancellationToken)
        Dim collector As New TextCollector(ctx.MaxChars)
        collector.Append(text)
        ' The result is always flagged as OCR-derived.
        Return collector.ToResult(True)
    End Function
End Class

''' <summary>
''' Extraction produced no usable text for this file.
''' </summary>
Public Class NoTextAvailableException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Extraction failed transiently and may be retried later.
''' </summary>
Public Class RetryLaterException
    Inherits Exception
    ''' <summary>
    ''' Keeps the underlying failure as InnerException so that the cause stays available to whoever
    ''' retries.
    ''' </summary>
    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
