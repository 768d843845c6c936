''' <summary>EXIF / photo metadata extracted from an image or video.</summary>
Public Class MediaInfo
    Public Property Latitude As Double?
    Public Property Longitude As Double?
    ''' <summary>When the photo/video was taken (UTC), if known.</summary>
    Public Property TakenAtUtc As DateTime?

    ''' <summary>
    ''' Both coordinates must be present; a latitude without a longitude counts as no location.
    ''' </summary>
    Public ReadOnly Property HasLocation As Boolean
        Get
            Return Latitude.HasValue AndAlso Longitude.HasValue
        End Get
    End Property
End Class
