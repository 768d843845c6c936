' Reads gzip-compressed, tab-separated geo exports from a directory (by default a GeoData folder
' beside the application) and turns their rows into GeoRegion and GeoPlace objects. ReadRegions
' and EnumeratePlaces both go through the private ReadLines iterator, which decompresses a file,
' skips empty lines and splits each line on tabs. EnumeratePlaces is lazy, so its file stays open
' until enumeration ends or is disposed. The class also has helpers for a display name and a
' great-circle distance, and it keeps no state between calls.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Liest die komprimierten TSV-Exporte der Geo-Daten.
''' </summary>
Public NotInheritable Class GeoDataFiles
    ''' <summary>
    ''' The private constructor prevents instances, so callers use only the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DefaultDirectory As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, "GeoData")
        End Get
    End Property

    Public Shared Function Exists(Optional dir As String = Nothing) As Boolean
        ' Only the places and regions files are required, and version.txt is not.
        dir = If(dir, DefaultDirectory)
        Return File.Exists(Path.Combine(dir, "places.tsv.gz")) AndAlso File.Exists(Path.Combine(dir, "regions.tsv.gz"))
    End Function

    Public Shared Function ReadVersion(Optional dir As String = Nothing) As String
        Dim f = Path.Combine(If(dir, DefaultDirectory), "version.txt")
        If Not File.Exists(f) Then
            ' A missing version file yields this placeholder instead of an exception.
            Return "unbekannt"
        End If
        Return File.ReadAllText(f).Trim()
    End Function

    Public Shared Function ReadRegions(Optional dir As String = Nothing) As Dictionary(Of String, GeoRegion)
        Dim result As New Dictionary(Of String, GeoRegion)(StringComparer.OrdinalIgnoreCase)
        ' Keys ignore case, and a code that appears again overwrites the earlier row. When the
        ' third column is absent, Names falls back to the name.
        For Each t In ReadLines(Path.Combine(If(dir, DefaultDirectory), "regions.tsv.gz"))
            ' code, name, names
            result(t(0)) = New GeoRegion() With {.Code = t(0), .Name = t(1), .Names = If(t.Length > 2, t(2), t(1))}
        Next
        Return result
    End Function

    ''' <summary>
    ''' Anzeigename eines Ortes: Ort, Region, Land. Stimmt die Region mit dem
    ''' Ortsnamen überein (Hamburg, Berlin, …), wird sie nicht doppelt ausgewiesen.
    ''' </summary>
    Public Shared Function BuildDisplayName(placeName As String, regionName As String, countryName As String) As String
        Dim parts As New List(Of String) From {placeName}
        ' For example, ("Köln", "Nordrhein-Westfalen", Nothing) gives "Köln, Nordrhein-Westfalen",
        ' because an empty country is also left out.
        If Not String.IsNullOrEmpty(regionName) AndAlso Not String.Equals(regionName, placeName, StringComparison.OrdinalIgnoreCase) Then
            parts.Add(regionName)
        End If
        If Not String.IsNullOrEmpty(countryName) Then
            parts.Add(countryName)
        End If
        Return String.Join(", ", parts)
    End Function

    ''' <summary>Entfernung in Kilometern (Haversine).</summary>
    Public Shared Function DistanceKm(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim dLat = (lat2 - lat1) * Math.PI / 180.0
        Dim dLon = (lon2 - lon1) * Math.PI / 180.0
        Dim a = Math.Pow(Math.Sin(dLat / 2.0), 2) + Math.Cos(lat1 * Math.PI / 180.0) * Math.Cos(lat2 * Math.PI / 180.0) * Math.Pow(Math.Sin(dLon / 2.0), 2)
        ' 12742 is twice the mean Earth radius of 6371 km. Math.Min stops rounding from pushing
        ' the square root above 1, which would make Asin return NaN.
        Return 12742.0 * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
    End Function

    Public Shared Iterator Function EnumeratePlaces(Optional dir As String = Nothing, Optional includeNames As Boolean = True) As IEnumerable(Of GeoPlace)
        ' Numbers are parsed with invariant culture, so the decimal point is "." whatever the
        ' machine locale. A malformed field throws during enumeration. The repeated country and
        ' admin codes are interned so rows share one instance.
        For Each t In ReadLines(Path.Combine(If(dir, DefaultDirectory), "places.tsv.gz"))
            ' id, name, lat, lon, cc, a1, pop, names
            Yield New GeoPlace() With {
                .Id = Integer.Parse(t(0), CultureInfo.InvariantCulture),
                .Name = t(1),
                .Latitude = Double.Parse(t(2), CultureInfo.InvariantCulture),
                .Longitude = Double.Parse(t(3), CultureInfo.InvariantCulture),
                .CountryCode = String.Intern(t(4)),
                .Admin1Code = String.Intern(t(5)),
                .Population = Long.Parse(t(6), CultureInfo.InvariantCulture),
                .Names = If(includeNames AndAlso t.Length > 7, t(7), "")
            }
        Next
    End Function

    Private Shared Iterator Function ReadLines(filePath As String) As IEnumerable(Of String())
        ' The Using blocks close the file when the loop finishes or when the caller disposes the
        ' enumerator early.
        Using gz As New GZipStream(File.OpenRead(filePath), CompressionMode.Decompress)
            Using reader As New StreamReader(gz, Encoding.UTF8)
                Dim line As String
                Do
                    line = reader.ReadLine()
                    If line Is Nothing Then
                        Exit Do
                    End If
                    If line.Length > 0 Then
                        Yield line.Split(vbTab)
                    End If
                Loop
            End Using
        End Using
    End Function
End Class
