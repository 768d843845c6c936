''' <summary>One row of search output.</summary>
Public Class SearchHit
    Public Property Id As Long
    Public Property Path As String = ""
    Public Property Name As String = ""
    Public Property Folder As String = ""
    Public Property Extension As String = ""
    Public Property Size As Long
    Public Property Modified As DateTime
    Public Property Status As IndexStatus
    Public Property OcrUsed As Boolean
    Public Property NameHits As Integer
    Public Property ContentRank As Double

    ''' <summary>EXIF position of the image, if known.</summary>
    Public Property Latitude As Double?
    Public Property Longitude As Double?
    ''' <summary>Photo date (UTC), if known.</summary>
    Public Property TakenAt As DateTime?
    ''' <summary>Resolved place name and distance (km).</summary>
    Public Property PlaceName As String
    ''' <summary>
    ''' PlaceName and DistanceKm stay Nothing when no place was resolved for the hit.
    ''' </summary>
    Public Property DistanceKm As Double?

    ''' <summary>
    ''' True only when both coordinates are set. A hit can carry TakenAt without any location.
    ''' </summary>
    Public ReadOnly Property HasLocation As Boolean
        Get
            Return Latitude.HasValue AndAlso Longitude.HasValue
        End Get
    End Property
End Class
