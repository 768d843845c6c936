''' <summary>A first-level administrative region (state / province) from the gazetteer.</summary>
Public Class GeoRegion
    ''' <summary>
    ''' Code and Name start as empty strings, never Nothing, on a new region.
    ''' </summary>
    Public Property Code As String = ""
    Public Property Name As String = ""
    ''' <summary>Alternate names for cross-language lookup.</summary>
    Public Property Names As String = ""
End Class
