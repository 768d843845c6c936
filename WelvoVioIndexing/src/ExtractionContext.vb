Option Strict On
Option Explicit On

''' <summary>Laufzeit-Kontext einer einzelnen Extraktion.</summary>
Public Class ExtractionContext

    ''' <summary>Maximalzahl an extrahierten Zeichen.</summary>
    Public Property MaxChars As Integer

    ''' <summary>OCR fuer bildbasierte Inhalte erlauben.</summary>
    Public Property OcrEnabled As Boolean

    ''' <summary>OCR-Seitenlimit pro Dokument.</summary>
    Public Property MaxOcrPages As Integer

    ''' <summary>OCR-Dienst (kann Nothing sein, wenn OCR aus ist).</summary>
    Public Property Ocr As OcrService

    ''' <summary>Abbruchsignal (Timeout, Stop, App-Ende).</summary>
    Public Property CancellationToken As Threading.CancellationToken

End Class
