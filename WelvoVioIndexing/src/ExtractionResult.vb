Option Strict On
Option Explicit On

''' <summary>Ergebnis einer Textextraktion.</summary>
Public Class ExtractionResult

    ''' <summary>Extrahierter (kanonisierter) Text.</summary>
    Public Property Text As String = ""

    ''' <summary>Ob OCR zur Extraktion beigetragen hat.</summary>
    Public Property OcrUsed As Boolean

    ''' <summary>Ob der Text an Limits abgeschnitten wurde.</summary>
    Public Property Truncated As Boolean

End Class
