Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Extensions.Logging.Abstractions
Imports WelvoVio.Core
Imports WelvoVio.Indexing
Imports Xunit

''' <summary>FileIndexer und Ortsdaten gegen die Test-Datenbank (127.0.0.1:54329).</summary>
<Collection(CoreSerial.Name)>
Public Class IndexingDbTests
    Implements IDisposable

    ''' <summary>
    ''' Per-instance temporary folder. Its path is also the "folder" value that
    ''' ProcessAsync_SetsStatusPerOutcome queries.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("welvovio-index-").FullName
    ''' <summary>
    ''' One connection setup per test instance, disposed together with the folder.
    ''' </summary>
    Private ReadOnly _db As New Database(New DatabaseConfig())

    Public Sub Dispose() Implements IDisposable.Dispose
        _db.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Ensures the schema first, then feeds each file to a new FileIndexer in turn. OCR is off, so
    ''' results depend only on the text extractors.
    ''' </summary>
    Private Async Function IndexAsync(ParamArray names As String()) As Task
        Await _db.EnsureSchemaAsync()
        Dim indexer As New FileIndexer(New IndexRepository(_db), New AppConfig With {.OcrEnabled = False}, NullLogger.Instance)
        For Each name In names
            Await indexer.ProcessAsync(Path.Combine(_dir, name), CancellationToken.None)
        Next
    End Function

    <Fact>
    Public Async Function ProcessAsync_IndexesFindsAndRemovesFile() As Task
        Dim file = Path.Combine(_dir, "protokoll.txt")
        IO.File.WriteAllText(file, "Die Zylinderkopfdichtung wurde gewechselt.")
        ' Indexing writes the row, and the search for a word from the content must return it with
        ' status Ok.
        Await IndexAsync("protokoll.txt")
        Dim search As New SearchService(_db)
        Assert.Contains(Await search.SearchAsync("Zylinderkopfdichtung", 50), Function(h) h.Path = file AndAlso h.Status = IndexStatus.Ok)

        IO.File.Delete(file)
        ' The file is gone, so processing the same path again must delete it from the index.
        Await IndexAsync("protokoll.txt")
        Assert.DoesNotContain(Await search.SearchAsync("Zylinderkopfdichtung", 50), Function(h) h.Path = file)
    End Function

    <Fact>
    Public Async Function ProcessAsync_SetsStatusPerOutcome() As Task
        ' Four outcomes side by side. Readable text gives Ok. An ODT that is not a package falls
        ' back to name only. A password-protected Office file is name only with a message. A
        ' broken package is an error.
        File.WriteAllText(Path.Combine(_dir, "ok.txt"), "Inhalt")
        File.WriteAllText(Path.Combine(_dir, "nur-endung.odt"), "kein OpenDocument-Paket")
        ' Verschluesselte Office-Dateien sind OLE-Verbunddateien statt ZIP-Paketen.
        File.WriteAllBytes(Path.Combine(_dir, "geschuetzt.docx"), New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}.Concat(New Byte(503) {}).ToArray())
        ' The file starts with "PK" like a ZIP package but is not one. Unlike nur-endung.odt, it
        ' is expected to end in status Error.
        File.WriteAllText(Path.Combine(_dir, "kaputt.docx"), "PK kein Paket")
        Await IndexAsync("ok.txt", "nur-endung.odt", "geschuetzt.docx", "kaputt.docx")

        ' Rows are keyed by file name, so each assertion can pick its own outcome.
        Dim rows As New Dictionary(Of String, (Status As IndexStatus, [Error] As String))
        ' status is read as a smallint and cast to IndexStatus. A NULL in error becomes Nothing.
        Using cmd = _db.DataSource.CreateCommand("SELECT name, status, error FROM files WHERE folder = @f")
            cmd.Parameters.AddWithValue("f", _dir)
            Using rd = Await cmd.ExecuteReaderAsync()
                While Await rd.ReadAsync()
                    rows(rd.GetString(0)) = (CType(rd.GetInt16(1), IndexStatus), If(rd.IsDBNull(2), Nothing, rd.GetString(2)))
                End While
            End Using
        End Using
        ' The rows are removed before the assertions run, so a failing assertion does not leave
        ' them in the shared database.
        Await New IndexRepository(_db).DeleteUnderAsync(_dir)

        Assert.Equal(IndexStatus.Ok, rows("ok.txt").Status)
        Assert.Equal(IndexStatus.NameOnly, rows("nur-endung.odt").Status)
        Assert.Equal((IndexStatus.NameOnly, "Datei ist kennwortgeschuetzt"), rows("geschuetzt.docx"))
        Assert.Equal(IndexStatus.Error, rows("kaputt.docx").Status)
    End Function

    ''' <summary>
    ''' Uses the shipped place data. A random version imports, repeating it is skipped, and
    ''' switching back to the shipped version imports again. That also leaves the shipped data in
    ''' place for the lookups that follow.
    ''' </summary>
    <Fact>
    Public Async Function GeoImport_OnlyForNewVersion() As Task
        Await _db.EnsureSchemaAsync()
        Dim repo As New GeoRepository(_db)
        ' The place enumeration is created anew on each call to the lambda, so every import reads
        ' the data files from the start.
        Dim import = Function(version As String) repo.ImportIfNeededAsync(GeoDataFiles.EnumeratePlaces(), GeoDataFiles.ReadRegions().Values, version)
        Dim other = "test-" & Guid.NewGuid().ToString("N")
        Assert.True(Await import(other))
        Assert.False(Await import(other))
        Assert.True(Await import(GeoDataFiles.ReadVersion()))

        ' An English alternative name finds the place, but the display name uses the German names
        ' for place, region and country.
        Assert.Equal("München, Bayern, Deutschland", (Await repo.FindPlacesAsync("Munich")).First().DisplayName)
        ' A country code after the comma narrows the search. This display name has only two parts.
        Assert.Equal("Dubai, Vereinigte Arabische Emirate", (Await repo.FindPlacesAsync("Dubai, AE")).First().DisplayName)
    End Function

End Class

''' <summary>
''' Needs no database, so it is not part of the serial collection.
''' </summary>
Public Class MediaGeoTests
    Implements IDisposable

    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("welvovio-media-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub Photo_GpsAndDate_ResolveToShippedPlace()
        Dim file = Path.Combine(_dir, "foto.jpg")
        IO.File.WriteAllBytes(file, JpegWithGps())
        Dim info = MediaMetadataReader.Read(file)
        ' 48° 8' 15" is 48 + 8/60 + 15/3600 = 48.1375, and 11° 34' 30" is 11.575.
        Assert.Equal(48.1375, info.Latitude.Value, 6)
        Assert.Equal(11.575, info.Longitude.Value, 6)
        ' The EXIF time carries no zone, so the test expects it to be read as local time and
        ' converted to UTC.
        Assert.Equal(New DateTime(2023, 5, 17, 14, 30, 0, DateTimeKind.Local).ToUniversalTime(), info.TakenAtUtc.Value)

        ' Loads the shipped place data, the same data that GeoImport_OnlyForNewVersion imports.
        Dim geocoder = ReverseGeocoder.LoadDefault()
        Assert.Equal("München, Bayern, Deutschland", geocoder.Lookup(info.Latitude.Value, info.Longitude.Value).DisplayName)
        ' Mitten im Atlantik liegt kein Ort naeher als MaxDistanceKm.
        Assert.Null(geocoder.Lookup(40, -30))
        ' Auf 60° Breite misst ein Laengengrad nur rund 55 km: der Ort drei Zellen westlich liegt 137 km entfernt.
        Dim north As New ReverseGeocoder({New GeoPlace With {.Name = "Nord", .Latitude = 60.5, .Longitude = 7.5, .CountryCode = "NO", .Admin1Code = "NO.1"}},
                                         New Dictionary(Of String, GeoRegion), "test")
        ' The query point lies 2.51 degrees of longitude east of the only place, yet it must still
        ' resolve to it.
        Assert.Equal("Nord", north.Lookup(60.5, 10.01)?.Place.Name)
    End Sub

    ''' <summary>JPEG mit EXIF (TIFF little-endian): Aufnahmezeit und GPS N 48° 8' 15", E 11° 34' 30".</summary>
    Private Shared Function JpegWithGps() As Byte()
        ' The TIFF block is built by hand. Every offset written below is counted from the start of
        ' this stream.
        Dim tiff As New MemoryStream()
        Dim w As New BinaryWriter(tiff)
        ' After the 4-byte header comes the offset 8 of the first IFD, which starts right after
        ' these 8 bytes.
        w.Write(New Byte() {&H49, &H49, &H2A, 0}) : w.Write(8)
        ' IFD0 ab 8: Zeiger auf Exif-IFD (38) und GPS-IFD (76)
        w.Write(CShort(2)) : Entry(w, &H8769, 4, 1, 38) : Entry(w, &H8825, 4, 1, 76) : w.Write(0)
        ' Exif-IFD ab 38: DateTimeOriginal, Text ab 56
        w.Write(CShort(1)) : Entry(w, &H9003, 2, 20, 56) : w.Write(0)
        w.Write(Encoding.ASCII.GetBytes("2023:05:17 14:30:00" & vbNullChar))
        ' GPS-IFD ab 76: Bezug N/E im Feld, Brueche ab 130 und 154
        w.Write(CShort(4))
        ' Each IFD entry is 12 bytes. IFD0 is 2 + 2×12 + 4 = 30 bytes, so it ends at 38. The Exif
        ' IFD ends at 38 + 18 = 56, and its 20-character text ends at 76. The GPS IFD is 2 + 4×12
        ' + 4 = 54 bytes, ending at 130. Three rationals take 24 bytes, so the longitude starts at
        ' 154. The one-letter references fit inside the 4-byte value field.
        Entry(w, 1, 2, 2, AscW("N"c)) : Entry(w, 2, 5, 3, 130) : Entry(w, 3, 2, 2, AscW("E"c)) : Entry(w, 4, 5, 3, 154) : w.Write(0)
        ' Each value becomes a rational of value over 1, one rational each for degrees, minutes
        ' and seconds.
        For Each v In {48, 8, 15, 11, 34, 30}
            w.Write(v) : w.Write(1)
        Next
        Dim app1 = Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar).Concat(tiff.ToArray()).ToArray()
        ' The JPEG segment length counts its own two length bytes as well as the payload. It is
        ' written big-endian as a high and a low byte.
        Dim length = app1.Length + 2
        Return New Byte() {&HFF, &HD8, &HFF, &HE1, CByte(length >> 8), CByte(length And &HFF)}.Concat(app1).Concat(New Byte() {&HFF, &HD9}).ToArray()
    End Function

    ''' <summary>
    ''' Writes one 12-byte IFD entry: a 2-byte tag, 2-byte type, 4-byte count and 4-byte value or
    ''' offset, in the writer's little-endian order.
    ''' </summary>
    Private Shared Sub Entry(w As BinaryWriter, tag As Integer, type As Short, count As Integer, value As Integer)
        w.Write(CUShort(tag)) : w.Write(type) : w.Write(count) : w.Write(value)
    End Sub

End Class
