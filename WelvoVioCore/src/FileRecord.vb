''' <summary>Describes a file to be indexed.</summary>
Public Class FileRecord
    ''' <summary>
    ''' Path starts as an empty string, so a new record never has Nothing there; ErrorMessage,
    ''' Media and Place stay Nothing until set.
    ''' </summary>
    Public Property Path As String = ""
    Public Property Size As Long
    Public Property ModifiedUtc As Date
    Public Property Status As IndexStatus
    Public Property OcrUsed As Boolean
    Public Property ErrorMessage As String
    ''' <summary>Text chunks extracted from the file.</summary>
    Public Property Chunks As IList(Of String) = New List(Of String)()
    ''' <summary>EXIF / photo metadata, when present.</summary>
    Public Property Media As MediaInfo
    ''' <summary>Place resolved from this file's GPS coordinates, if any.</summary>
    Public Property Place As GeoMatch
End Class
