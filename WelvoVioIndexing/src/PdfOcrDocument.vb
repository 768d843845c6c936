Imports System.IO
Imports System.Threading
Imports Windows.Data.Pdf

''' <summary>
''' A PDF loaded by <see cref="OcrService.OpenPdfAsync"/> for page-by-page OCR. Owns the file
''' stream the Windows PDF renderer reads from and closes it on Dispose.
''' </summary>
Public Class PdfOcrDocument
    Implements IDisposable

    Private ReadOnly _ocr As OcrService
    Private ReadOnly _doc As PdfDocument
    Private ReadOnly _stream As Stream

    Public Sub New(ocr As OcrService, doc As PdfDocument, stream As Stream)
        _ocr = ocr
        _doc = doc
        _stream = stream
    End Sub

    ''' <summary>Renders the zero-based page and returns the text recognised on it.</summary>
    Public Function RecognizePageAsync(pageIndex As Integer, ct As CancellationToken) As Task(Of String)
        Return _ocr.RecognizePdfPageAsync(_doc, pageIndex, ct)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _stream.Dispose()
    End Sub

End Class
