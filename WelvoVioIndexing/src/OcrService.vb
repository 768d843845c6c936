Imports System.IO
Imports System.Threading
Imports Windows.Data.Pdf
Imports Windows.Globalization
Imports Windows.Graphics.Imaging
Imports Windows.Media.Ocr
Imports Windows.Storage.Streams

''' <summary>
''' Wraps the Windows.Media.Ocr engine and the Windows.Data.Pdf renderer to
''' extract text from images and scanned PDFs. See <see cref="PdfOcrDocument"/>
''' for the page-by-page PDF API and <see cref="RecognizeImageFileAsync"/> for
''' single images.
''' </summary>
Public Class OcrService

    Private ReadOnly _engine As OcrEngine
    Private ReadOnly _gate As New SemaphoreSlim(1, 1)

    ''' <summary>DPI used when rendering PDF pages for OCR. 200 balances
    ''' accuracy against memory and OCR time.</summary>
    Public Const RenderDpi As Double = 200

    ''' <param name="languages">Ordered list of language tags, e.g.
    ''' "en-US", "nl-NL". The first installed language in the list is used
    ''' for the OCR engine; if none match, the user's profile languages
    ''' are tried as a last resort.</param>
    Public Sub New(languages As IEnumerable(Of String))
        For Each tag In languages
            ' A malformed tag or failed engine creation is ignored so the next preferred tag is
            ' tried.
            Try
                Dim lang As New Language(tag)
                If OcrEngine.IsLanguageSupported(lang) Then
                    _engine = OcrEngine.TryCreateFromLanguage(lang)
                    If _engine IsNot Nothing Then Exit For
                End If
            Catch
            End Try
        Next
        If _engine Is Nothing Then
            ' This can also return Nothing; IsAvailable then reports False and recognition returns
            ' empty text.
            _engine = OcrEngine.TryCreateFromUserProfileLanguages()
        End If
    End Sub

    ''' <summary>True when an OCR engine is available. Languages which
    ''' aren't installed can be added via Windows Settings → Time &amp;
    ''' language → Language → Optional language features.</summary>
    Public ReadOnly Property IsAvailable As Boolean
        Get
            Return _engine IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property LanguageTag As String
        Get
            Return _engine?.RecognizerLanguage?.LanguageTag
        End Get
    End Property

    ''' <summary>Language tags for every OCR language currently installed
    ''' on this machine. Empty when no OCR language pack is available yet.</summary>
    Public Shared Function InstalledLanguages() As List(Of String)
        Return OcrEngine.AvailableRecognizerLanguages.Select(Function(l) l.LanguageTag).ToList()
    End Function

    ''' <summary>Loads a PDF document for page-by-page OCR.</summary>
    Public Async Function OpenPdfAsync(path As String) As Task(Of PdfOcrDocument)
        ' On success the stream goes to PdfOcrDocument, which takes ownership; it is disposed here
        ' only when loading fails.
        Dim fs = IO.File.OpenRead(path)
        Try
            Dim doc = Await PdfDocument.LoadFromStreamAsync(fs.AsRandomAccessStream())
            Return New PdfOcrDocument(Me, doc, fs)
        Catch
            fs.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>Renders a single PDF page to an in-memory bitmap, scaled so
    ''' its longest dimension won't exceed the OCR engine's MaxImageDimension.
    ''' Returns the text recognised on that page.</summary>
    Friend Async Function RecognizePdfPageAsync(doc As PdfDocument, pageIndex As Integer, ct As Threading.CancellationToken) As Task(Of String)
        ct.ThrowIfCancellationRequested()
        Using page = doc.GetPage(CUInt(pageIndex))
            ' Page sizes are in DIPs, 96 per inch, so this converts them to pixels at RenderDpi.
            Dim scale = RenderDpi / 96.0
            Dim w = page.Size.Width * scale
            Dim h = page.Size.Height * scale
            Dim max As Double = OcrEngine.MaxImageDimension
            ' Factor is capped at 1, so pages are only ever shrunk, never enlarged. Example: a
            ' 816×1056 DIP page at 200 DPI is 1700×2200 px; if that exceeds the limit, both sides
            ' scale by the same ratio to keep the aspect.
            Dim shrink = Math.Min(1.0, max / Math.Max(w, h))
            ' A white background keeps transparent PDF regions from rendering dark behind the
            ' text.
            Dim options As New PdfPageRenderOptions() With {
                .DestinationWidth = CUInt(Math.Max(1, w * shrink)),
                .DestinationHeight = CUInt(Math.Max(1, h * shrink)),
                .BackgroundColor = Windows.UI.Color.FromArgb(255, 255, 255, 255)
            }
            Using stream As New InMemoryRandomAccessStream()
                Await page.RenderToStreamAsync(stream, options)
                Dim decoder = Await BitmapDecoder.CreateAsync(stream)
                Using bmp = Await decoder.GetSoftwareBitmapAsync(BitmapPixelFormat.Bgra8, BitmapAlphaMode.Premultiplied)
                    Return Await RecognizeAsync(bmp)
                End Using
            End Using
        End Using
    End Function

    Private Shared Async Function GetScaledBitmapAsync(frame As BitmapFrame, width As UInteger, height As UInteger) As Task(Of SoftwareBitmap)
        Dim max = OcrEngine.MaxImageDimension
        Dim transform As New BitmapTransform()
        ' Downscales only when a side exceeds the limit; smaller images keep their size.
        If width > max OrElse height > max Then
            Dim ratio = max / Math.Max(width, height)
            transform.ScaledWidth = CUInt(Math.Max(1, width * ratio))
            transform.ScaledHeight = CUInt(Math.Max(1, height * ratio))
        End If
        Return Await frame.GetSoftwareBitmapAsync(BitmapPixelFormat.Bgra8, BitmapAlphaMode.Premultiplied, transform, ExifOrientationMode.RespectExifOrientation, ColorManagementMode.DoNotColorManage)
    End Function

    Private Async Function RecognizeAsync(bmp As SoftwareBitmap) As Task(Of String)
        If _engine Is Nothing Then Return ""
        ' Serialises recognition so this instance's engine runs one bitmap at a time, even when
        ' pages or files are processed concurrently.
        Await _gate.WaitAsync()
        Try
            Dim result = Await _engine.RecognizeAsync(bmp)
            Return String.Join(vbLf, result.Lines.Select(Function(l) l.Text))
        Finally
            _gate.Release()
        End Try
    End Function

    ''' <summary>Single-shot OCR of a whole image file (PNG/JPEG/TIFF/BMP/GIF/HEIC).
    ''' Multi-page TIFFs are joined with newlines, max <paramref name="maxPages"/>.</summary>
    Public Async Function RecognizeImageFileAsync(path As String, maxPages As Integer, ct As Threading.CancellationToken) As Task(Of String)
        Dim sb As New System.Text.StringBuilder()
        Using fs = IO.File.OpenRead(path)
            Dim decoder = Await BitmapDecoder.CreateAsync(fs.AsRandomAccessStream())
            ' A maxPages of zero or less still reads one frame, and the count never exceeds the
            ' frames the file has.
            Dim pageCount = CInt(Math.Min(decoder.FrameCount, CUInt(Math.Max(1, maxPages))))
            For i = 0 To pageCount - 1
                ct.ThrowIfCancellationRequested()
                Dim frame = Await decoder.GetFrameAsync(CUInt(i))
                Using bmp = Await GetScaledBitmapAsync(frame, frame.PixelWidth, frame.PixelHeight)
                    ' Each frame's text ends with a newline, including the last.
                    sb.AppendLine(Await RecognizeAsync(bmp))
                End Using
            Next
        End Using
        Return sb.ToString()
    End Function

End Class
