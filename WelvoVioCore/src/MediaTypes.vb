''' <summary>Extensions that carry photo metadata (EXIF / container tags).</summary>
Public NotInheritable Class MediaTypes
    ''' <summary>
    ''' Lookups ignore case and each entry keeps its leading dot, so ".JPG" matches but "jpg" does
    ''' not.
    ''' </summary>
    Public Shared ReadOnly Images As HashSet(Of String) = New HashSet(Of String)(
        {".jpg", ".jpeg", ".heic", ".heif", ".tif", ".tiff", ".png", ".dng",
         ".webp", ".cr2", ".cr3", ".nef", ".arw", ".orf", ".rw2"},
        StringComparer.OrdinalIgnoreCase)

    Public Shared ReadOnly Videos As HashSet(Of String) = New HashSet(Of String)(
        {".mp4", ".mov", ".m4v", ".3gp"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The private constructor blocks instances, so only the shared members are usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when the extension is in either set, so ".MOV" returns true.
    ''' </summary>
    Public Shared Function IsMedia(ByVal [extension] As String) As Boolean
        Return Images.Contains([extension]) OrElse Videos.Contains([extension])
    End Function
End Class
