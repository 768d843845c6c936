Imports System.Globalization
Imports Npgsql
Imports WelvoVio.Core
Imports Xunit

''' <summary>
''' Core gegen das echte PostgreSQL mit den Vorgaben von DatabaseConfig (127.0.0.1:54329, welvovio).
''' Die Tests leeren bzw. schreiben die gemeinsame Datenbank und laufen deshalb allein.
''' </summary>
<Collection(CoreSerial.Name)>
Public Class CoreDatabaseTests
    ''' <summary>
    ''' Every test file lives under this prefix. Assertions filter hits by it because the shared
    ''' database can also hold rows written by other tests or earlier runs.
    ''' </summary>
    Private Const Folder As String = "/wv-test/suche/"

    ''' <summary>
    ''' Opens a fresh connection from the database's data source and runs the text as a non-query. A
    ''' single string can carry several statements separated by semicolons, as the schema test
    ''' relies on.
    ''' </summary>
    Private Shared Async Function ExecAsync(db As Database, sql As String) As Task
        Using cn = Await db.DataSource.OpenConnectionAsync()
            Using cmd As New NpgsqlCommand(sql, cn)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the applied migration numbers in ascending order. Ascending order lets a test
    ''' compare them directly with Enumerable.Range(1, Database.SchemaVersion).
    ''' </summary>
    Private Shared Async Function VersionsAsync(db As Database) As Task(Of Integer())
        Dim list As New List(Of Integer)
        Using cn = Await db.DataSource.OpenConnectionAsync()
            Using cmd As New NpgsqlCommand("SELECT version FROM schema_version ORDER BY version", cn)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        list.Add(rd.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Drops the whole public schema of the shared database, which is why the class sits in the
    ''' serial collection. It then checks three things: a fresh install, a repeated call that
    ''' changes nothing, and a database missing only the newest migration.
    ''' </summary>
    <Fact>
    Public Async Function SchemaAufLeererUndAufMigrierterDatenbank() As Task
        Using db As New Database(New DatabaseConfig())
            Await ExecAsync(db, "DROP SCHEMA public CASCADE; CREATE SCHEMA public")
            ' The expected result is one schema_version row per version, from 1 up to
            ' Database.SchemaVersion, with no gaps and no duplicates.
            Dim all = Enumerable.Range(1, Database.SchemaVersion).ToArray()
            Await db.EnsureSchemaAsync()
            Assert.Equal(all, Await VersionsAsync(db))
            ' A freshly created schema already reports the indexer state "neu" before anything has
            ' written a status.
            Assert.Equal("neu", (Await New IndexRepository(db).ReadStatusAsync()).State)
            ' A second EnsureSchemaAsync on an up-to-date database must leave the version list
            ' unchanged, so it must not add duplicate rows.
            Await db.EnsureSchemaAsync()
            Assert.Equal(all, Await VersionsAsync(db))
            ' Ein Stand ohne die letzte Migration bekommt genau diese nachgereicht.
            Await ExecAsync(db, $"DROP TABLE word_check; DELETE FROM schema_version WHERE version = {Database.SchemaVersion}")
            Await db.EnsureSchemaAsync()
            Assert.Equal(all, Await VersionsAsync(db))
            ' Only a query is run, with no assertion. If the re-applied migration had not
            ' recreated word_check, the query would throw and fail the test.
            Await ExecAsync(db, "SELECT count(*) FROM word_check")
        End Using
    End Function

    ''' <summary>
    ''' alt.txt holds both words in one chunk next to "Bericht". neu.txt holds them in separate
    ''' chunks without "Bericht". The cases therefore separate several kinds of match: words across
    ''' chunks (both files), a quoted phrase (alt only), a missing word (alt only), a prefix "zorbl"
    ''' and an infix "rblax" (both files), a match only on the file name "neu" (neu only), and the
    ''' date bounds.
    ''' </summary>
    <Theory>
    <InlineData("zorblax quimbel", Nothing, Nothing, "alt.txt,neu.txt")>
    <InlineData("""zorblax quimbel""", Nothing, Nothing, "alt.txt")>
    <InlineData("quimbel bericht", Nothing, Nothing, "alt.txt")>
    <InlineData("zorbl", Nothing, Nothing, "alt.txt,neu.txt")>
    <InlineData("rblax", Nothing, Nothing, "alt.txt,neu.txt")>
    <InlineData("neu", Nothing, Nothing, "neu.txt")>
    <InlineData("zorblax", "2022-01-01", Nothing, "neu.txt")>
    <InlineData("zorblax", Nothing, "2021-12-31", "alt.txt")>
    Public Async Function SucheFindetIndexierteDateien(text As String, from As String, upTo As String, expected As String) As Task
        Using db As New Database(New DatabaseConfig())
            Await db.EnsureSchemaAsync()
            Dim repo As New IndexRepository(db)
            ' The same path is written on every run, so the upserts replace earlier rows instead
            ' of piling up duplicates in the shared database.
            Await repo.UpsertFileAsync(New FileRecord With {.Path = Folder & "alt.txt", .Size = 10,
                .ModifiedUtc = New Date(2020, 5, 1, 0, 0, 0, DateTimeKind.Utc), .Chunks = {"Der zorblax quimbel Bericht"}})
            Await repo.UpsertFileAsync(New FileRecord With {.Path = Folder & "neu.txt", .Size = 10,
                .ModifiedUtc = New Date(2023, 1, 1, 0, 0, 0, DateTimeKind.Utc), .Chunks = {"quimbel", "und zorblax"}})
            ' A null string stays a null Date?, so a missing bound does not restrict the search.
            ' Invariant culture keeps "2022-01-01" independent of the machine locale.
            Dim parse = Function(s As String) If(s Is Nothing, CType(Nothing, Date?), Date.Parse(s, CultureInfo.InvariantCulture))
            Dim hits = Await New SearchService(db).SearchAsync(New SearchQuery With {.Text = text, .DateFrom = parse(from), .DateTo = parse(upTo)})
            ' Names are sorted before joining, so the comparison does not depend on the order in
            ' which SearchAsync ranks the hits.
            Assert.Equal(expected, String.Join(",", hits.Where(Function(h) h.Path.StartsWith(Folder)).Select(Function(h) h.Name).Order()))
        End Using
    End Function

    ''' <summary>
    ''' Imports two places with the same name into the shared database, then searches both by name
    ''' and by radius. Searching by name checks that region and country names from the imported
    ''' regions appear in the display name.
    ''' </summary>
    <Fact>
    Public Async Function OrtssucheUeberImportierteOrte() As Task
        Using db As New Database(New DatabaseConfig())
            Await db.EnsureSchemaAsync()
            Dim geo As New GeoRepository(db)
            Dim places = {
                New GeoPlace With {.Id = 1, .Name = "Neustadt", .Latitude = 49.35, .Longitude = 8.14, .CountryCode = "DE", .Admin1Code = "DE.08",
                                   .Population = 53000, .Names = "Neustadt,Neustadt an der Weinstrasse"},
                New GeoPlace With {.Id = 2, .Name = "Neustadt", .Latitude = 50.73, .Longitude = 11.74, .CountryCode = "DE", .Admin1Code = "DE.15",
                                   .Population = 8000, .Names = "Neustadt"}}
            Dim regions = {New GeoRegion With {.Code = "DE", .Name = "Deutschland", .Names = "Deutschland,Germany"},
                           New GeoRegion With {.Code = "DE.08", .Name = "Rheinland-Pfalz", .Names = "Rheinland-Pfalz"},
                           New GeoRegion With {.Code = "DE.15", .Name = "Thüringen", .Names = "Thüringen,Thuringia"}}
            ' The random version makes the first import always run. The second call, with the same
            ' version and empty lists, must be skipped and report False.
            Dim version = "test-" & Guid.NewGuid().ToString("N")
            Assert.True(Await geo.ImportIfNeededAsync(places, regions, version))
            Assert.False(Await geo.ImportIfNeededAsync({}, {}, version))

            Assert.Equal({"Neustadt, Rheinland-Pfalz, Deutschland", "Neustadt, Thüringen, Deutschland"},
                         (Await geo.FindPlacesAsync("neustadt")).Select(Function(m) m.DisplayName))
            ' "Thuringia" appears only among the alternative names of region DE.15, so only place
            ' 2 matches.
            Dim place = Assert.Single(Await geo.FindPlacesAsync("Neustadt, Thuringia"))
            Assert.Equal(2, place.Place.Id)

            ' Fotos: eines am gefundenen Ort, eines am anderen Neustadt.
            Dim repo As New IndexRepository(db)
            ' Each photo lies 0.01 degrees north and east of its place. At about 50.7 degrees
            ' latitude that is roughly 1.11 km north and 0.70 km east, about 1.3 km in all, which
            ' the InRange check at the end expects.
            For Each p In places
                Await repo.UpsertFileAsync(New FileRecord With {.Path = $"/wv-test/ort/foto{p.Id}.jpg", .Size = 1, .ModifiedUtc = Date.UtcNow,
                    .Media = New MediaInfo With {.Latitude = p.Latitude + 0.01, .Longitude = p.Longitude + 0.01, .TakenAtUtc = New Date(2024, 7, 1, 0, 0, 0, DateTimeKind.Utc)},
                    .Place = New GeoMatch With {.Place = p, .DisplayName = p.Name}})
            Next
            Dim search As New SearchService(db)
            Dim ours = Function(hits As List(Of SearchHit)) hits.Where(Function(h) h.Path.StartsWith("/wv-test/ort/")).ToList()
            ' The stored DisplayName is just "Neustadt", yet the test expects the region's
            ' alternative name "Thuringia" to find foto2 and not foto1.
            Assert.Equal("/wv-test/ort/foto2.jpg", Assert.Single(ours(Await search.SearchAsync("Thuringia", 50))).Path)
            ' A 5 km radius around place 2 excludes foto1, which lies near the other Neustadt
            ' several hundred kilometres away.
            Dim near = Assert.Single(ours(Await search.SearchAsync(New SearchQuery With {.Center = place.Place, .RadiusKm = 5})))
            Assert.Equal("/wv-test/ort/foto2.jpg", near.Path)
            Assert.InRange(near.DistanceKm.Value, 1.0, 1.6)
        End Using
    End Function

    ''' <summary>
    ''' Writes a full status including two roots and reads it back. It then checks the formatted
    ''' headline and tray text at a fixed moment five minutes after the batch started.
    ''' </summary>
    <Fact>
    Public Async Function StatusSchreibenLesenUndAnzeigen() As Task
        Using db As New Database(New DatabaseConfig())
            Await db.EnsureSchemaAsync()
            Dim repo As New IndexRepository(db)
            Await repo.WriteStatusAsync(New IndexerStatus With {.State = "Indexiert", .QueueLength = 3, .LastFile = "/daten/a.txt", .Version = "1.2.3",
                .ProgressDone = 250, .ProgressTotal = 1000, .ActiveWorkers = 2, .ScanFolder = "/daten", .ScanFiles = 12,
                .BatchStarted = Date.UtcNow.AddMinutes(-5),
                .Roots = New List(Of RootStatus) From {New RootStatus With {.Path = "/daten", .Reachable = True, .FileCount = 7},
                                                       New RootStatus With {.Path = "//srv/weg", .IsNetwork = True, .Message = "nicht erreichbar"}}})
            Dim st = Await repo.ReadStatusAsync()
            Assert.Equal(("Indexiert", 3, "/daten/a.txt", "1.2.3", 2), (st.State, st.QueueLength, st.LastFile, st.Version, st.ActiveWorkers))
            Assert.Equal({"/daten", "//srv/weg"}, st.Roots.Select(Function(r) r.Path))
            Assert.Equal(7, st.Roots(0).FileCount)

            ' Taking "now" from the stored BatchStarted makes the elapsed time exactly 5 minutes,
            ' whatever rounding the database applied to the timestamp.
            Dim now = st.BatchStarted.Value.AddMinutes(5)
            ' 250 of 1000 is 25 %. The thousands separator in "1.000" is a dot.
            Assert.Equal("Indexiert 250 von 1.000 Dateien (25 %)", StatusFormatter.Headline(st, now))
            ' 250 files in 5 minutes is 50 per minute, so the remaining 750 give about 15 min.
            ' Only the second root is unreachable, because its Reachable flag was left at its
            ' default.
            Assert.Equal("WelvoVio - indexiert 25 %" & vbLf & "250 von 1.000 Dateien, noch ca. 15 min" & vbLf &
                         "Durchsucht: /daten (12)" & vbLf & "1 Ordner nicht erreichbar",
                         StatusFormatter.TrayText(st, Nothing, now))
        End Using
    End Function
End Class
