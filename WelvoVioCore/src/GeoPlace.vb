''' <summary>A populated place from the gazetteer.</summary>
Public Class GeoPlace
    Public Property Id As Integer
    Public Property Name As String = ""
    ''' <summary>
    ''' Unlike MediaInfo, these coordinates are not nullable, so an unset place reads as
    ''' latitude 0, longitude 0.
    ''' </summary>
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property CountryCode As String = ""
    Public Property Admin1Code As String = ""
    Public Property Population As Long
    ''' <summary>Alternate names for cross-language lookup.</summary>
    Public Property Names As String = ""
End Class
