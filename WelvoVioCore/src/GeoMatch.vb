''' <summary>A gazetteer place together with its distance from a reference point.</summary>
Public Class GeoMatch
    ''' <summary>
    ''' Place has no default and stays Nothing until assigned.
    ''' </summary>
    Public Property Place As GeoPlace
    Public Property DistanceKm As Double
    Public Property DisplayName As String = ""
End Class
