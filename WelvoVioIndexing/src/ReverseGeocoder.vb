Imports WelvoVio.Core

''' <summary>Sucht im geoname-Datensatz zu einer Koordinate den Ort. Der
''' Datensatz liegt im Speicher in einem Raster aus Ein-Grad-Zellen.</summary>
Public Class ReverseGeocoder
    ''' <summary>Weiter entfernte Orte gelten nicht als Treffer.</summary>
    Public Const MaxDistanceKm As Double = 150

    ' Schluessel: Zelle aus Breite und Laenge in ganzen Grad (siehe CellKey)
    Private ReadOnly _grid As New Dictionary(Of Integer, List(Of GeoPlace))
    Private ReadOnly _regions As Dictionary(Of String, GeoRegion)

    Public ReadOnly Property PlaceCount As Integer
    Public ReadOnly Property Version As String

    Public Sub New(places As IEnumerable(Of GeoPlace), regions As Dictionary(Of String, GeoRegion), version As String)
        _regions = regions
        Me.Version = version
        For Each p In places
            ' For example, 48.2/9.4 falls in cells 48 and 9, which gives key 138 * 360 + 189 =
            ' 49869.
            Dim key = CellKey(CellOf(p.Latitude), CellOf(p.Longitude))
            Dim list As List(Of GeoPlace) = Nothing
            If Not _grid.TryGetValue(key, list) Then
                list = New List(Of GeoPlace)()
                _grid(key) = list
            End If
            list.Add(p)
            ' Every place is counted, including places that share a cell.
            PlaceCount += 1
        Next
    End Sub

    Public Shared Function LoadDefault(Optional dir As String = Nothing) As ReverseGeocoder
        Return New ReverseGeocoder(GeoDataFiles.EnumeratePlaces(dir, False), GeoDataFiles.ReadRegions(dir), GeoDataFiles.ReadVersion(dir))
    End Function

    Private Shared Function CellOf(v As Double) As Integer
        Return CInt(Math.Floor(v))
    End Function

    Private Shared Function CellKey(latCell As Integer, lonCell As Integer) As Integer
        ' Auch negative Zell-Nummern in den Bereich 0 bis 359 stopfen,
        ' sonst landet eine Koordinate in der falschen Zelle.
        Dim lon As Integer = ((lonCell + 180) Mod 360 + 360) Mod 360
        Return (latCell + 90) * 360 + lon
    End Function

    Public Function Lookup(lat As Double, lon As Double) As GeoMatch
        If Double.IsNaN(lat) OrElse Double.IsNaN(lon) OrElse
           Math.Abs(lat) > 90 OrElse Math.Abs(lon) > 180 Then Return Nothing

        Dim latCell = CellOf(lat), lonCell = CellOf(lon)
        Dim best As GeoPlace = Nothing
        Dim bestDist As Double = Double.MaxValue

        ' Ring fuer Ring um die Zelle des Punkts suchen, so viele Zellen weit,
        ' wie MaxDistanceKm auf dieser Breite Laengengrade umfasst; liegt der
        ' beste Treffer schon innerhalb des abgesuchten Radius, wird nicht
        ' weiter gesucht.
        Dim cellKm = 111.0 * Math.Max(0.1, Math.Cos(lat * Math.PI / 180))
        For ring = 0 To CInt(Math.Ceiling(MaxDistanceKm / cellKm))
            For dLat = -ring To ring
                For dLon = -ring To ring
                    ' Only cells on the border of the ring are visited; the inner cells were
                    ' searched in earlier rings.
                    If Math.Max(Math.Abs(dLat), Math.Abs(dLon)) <> ring Then Continue For
                    Dim la = latCell + dLat
                    ' Latitude cells outside -90 to 89 are skipped and never wrapped.
                    If la < -90 OrElse la > 89 Then Continue For
                    Dim list As List(Of GeoPlace) = Nothing
                    If Not _grid.TryGetValue(CellKey(la, lonCell + dLon), list) Then Continue For
                    For Each p In list
                        Dim d = GeoDataFiles.DistanceKm(lat, lon, p.Latitude, p.Longitude)
                        If d < bestDist Then bestDist = d : best = p
                    Next
                Next
            Next
            ' Radius, den die bisher abgesuchten Ringe abdecken
            Dim ringKm = ring * cellKm
            If best IsNot Nothing AndAlso bestDist <= ringKm Then Exit For
        Next

        ' The nearest place still counts as no match if it lies beyond MaxDistanceKm.
        If best Is Nothing OrElse bestDist > MaxDistanceKm Then Return Nothing
        Return New GeoMatch() With {.Place = best, .DistanceKm = bestDist, .DisplayName = DisplayName(best)}
    End Function

    Public Function DisplayName(p As GeoPlace) As String
        Dim region As GeoRegion = Nothing
        Dim country As GeoRegion = Nothing
        ' An unknown region or country code leaves that name as Nothing for BuildDisplayName.
        _regions.TryGetValue(p.Admin1Code, region)
        _regions.TryGetValue(p.CountryCode, country)
        Return GeoDataFiles.BuildDisplayName(p.Name, region?.Name, country?.Name)
    End Function
End Class
