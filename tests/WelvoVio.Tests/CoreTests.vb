Imports System.IO
Imports System.Text.Json
Imports WelvoVio.Core
Imports Xunit

''' <summary>Core ohne Datenbank: Einstellungen, Statustexte, gespeicherte Suchen.</summary>
Public Class CoreTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets its own temporary directory, which
    ''' Dispose deletes recursively.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("wv-core-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub EinstellungenLadenSpeichernUndErsatz()
        ' The "neu" subdirectory does not exist yet. Load must therefore fall back to defaults,
        ' and Save must create the directory.
        Dim file = Path.Combine(_dir, "neu", "config.json")
        Dim store As New ConfigStore(file)
        Dim cfg = store.Load()
        Assert.True(cfg.IsFallback)
        ' The fallback configuration carries the default database port 54329.
        Assert.Equal(54329, cfg.Database.Port)

        cfg.WatchedFolders.Add(New WatchedFolder With {.Path = "/daten"})
        cfg.ExcludedFolderNames = New List(Of String) From {"tmp"}
        cfg.MaxResults = 50
        store.Save(cfg)
        Dim back = store.Load()
        Assert.False(back.IsFallback)
        Assert.Equal(50, back.MaxResults)
        Assert.Equal("/daten", Assert.Single(back.WatchedFolders).Path)
        ' Eine Liste in der Datei ersetzt die Vorgabe, statt sie zu ergaenzen.
        Assert.Equal({"tmp"}, back.ExcludedFolderNames)
        ' IsFallback is only a runtime marker and must not be written to the file.
        Assert.DoesNotContain("IsFallback", IO.File.ReadAllText(file))

        ' A file containing JSON null also yields the fallback configuration.
        IO.File.WriteAllText(file, "null")
        Assert.True(store.Load().IsFallback)
        IO.File.WriteAllText(file, "{ kaputt")
        ' Malformed JSON is not silently replaced by defaults. The JsonException reaches the
        ' caller.
        Assert.ThrowsAny(Of JsonException)(Function() store.Load())
    End Sub

    <Fact>
    Public Sub KopfzeileJeZustand()
        ' A fixed "now" keeps the staleness checks deterministic.
        Dim now As New Date(2025, 3, 1, 12, 0, 0)
        Dim cleanup = StatusFormatter.CleanupPrefix & " /alt"
        Assert.Equal("Status unbekannt", StatusFormatter.Headline(Nothing, now))
        ' A status last updated 31 seconds ago already counts as a service that no longer
        ' responds.
        Assert.Equal("Indexdienst antwortet nicht", StatusFormatter.Headline(New IndexerStatus With {.UpdatedAt = now.AddSeconds(-31)}, now))
        ' A cleanup state is shown unchanged even when progress numbers are present.
        Assert.Equal(cleanup, StatusFormatter.Headline(New IndexerStatus With {.State = cleanup, .UpdatedAt = now, .ProgressTotal = 9}, now))
        ' 999 of 1000 shows 99 %, so the percentage is not rounded up to 100.
        Assert.Equal("Indexiert 999 von 1.000 Dateien (99 %)",
                     StatusFormatter.Headline(New IndexerStatus With {.UpdatedAt = now, .ProgressDone = 999, .ProgressTotal = 1000}, now))
        ' Scanning without batch progress reports the number of files found, with a dot as the
        ' thousands separator.
        Assert.Equal("Durchsucht Ordner ... 1.234 Dateien gefunden",
                     StatusFormatter.Headline(New IndexerStatus With {.UpdatedAt = now, .ScanFolder = "/a", .ScanFiles = 1234}, now))
        ' With neither progress nor a scan, the headline reports the index size.
        Assert.Equal("Bereit - 1.234.567 Dateien im Index", StatusFormatter.Headline(New IndexerStatus With {.UpdatedAt = now, .FilesTotal = 1234567}, now))
    End Sub

    ''' <summary>
    ''' Durations round up: 0.4 s becomes "1 s", 61 s becomes "2 min", and 8100 s is shown as 2 h 15
    ''' min.
    ''' </summary>
    <Theory>
    <InlineData(0.4, "1 s")>
    <InlineData(61, "2 min")>
    <InlineData(8100, "2 h 15 min")>
    Public Sub DauerFormatieren(seconds As Double, expected As String)
        Assert.Equal(expected, StatusFormatter.FormatDuration(TimeSpan.FromSeconds(seconds)))
    End Sub

    ''' <summary>
    ''' The expected text is 112 characters: 29 for the first line, 56 for the shortened folder
    ''' line, 25 for the root line, plus two line feeds. The 60-character folder name keeps its
    ''' first 28 characters and its last segment. The two default RootStatus entries both count as
    ''' unreachable.
    ''' </summary>
    <Fact>
    Public Sub TooltipEndetVorDerUeberlaufendenZeile()
        Dim now As New Date(2025, 3, 1, 12, 0, 0)
        Dim st As New IndexerStatus With {.UpdatedAt = now, .FilesTotal = 5, .ScanFolder = "/" & New String("x"c, 60) & "/ordner", .ScanFiles = 3,
                                          .Roots = New List(Of RootStatus) From {New RootStatus(), New RootStatus()}}
        ' Die Hotkey-Zeile passt nicht mehr unter 127 Zeichen und entfaellt; der lange Ordner wird gekuerzt.
        Assert.Equal("WelvoVio - 5 Dateien im Index" & vbLf & "Durchsucht: /" & New String("x"c, 28) & "\...\ordner (3)" & vbLf & "2 Ordner nicht erreichbar",
                     StatusFormatter.TrayText(st, "Ctrl+Alt+Space", now))
    End Sub
End Class

''' <summary>Tests, die Prozesszustand (WELVOVIO_HOME) oder die gemeinsame Datenbank veraendern, laufen allein.</summary>
<CollectionDefinition(CoreSerial.Name, DisableParallelization:=True)>
Public Class CoreSerial
    ''' <summary>
    ''' Every class marked with this collection name runs one after another, never in parallel with
    ''' the others.
    ''' </summary>
    Public Const Name As String = "Core seriell"
End Class

''' <summary>
''' Redirects WELVOVIO_HOME to a fresh temporary folder, so saved searches go to an isolated file.
''' The test restores the variable afterwards.
''' </summary>
<Collection(CoreSerial.Name)>
Public Class SavedSearchesTests
    <Fact>
    Public Sub GespeicherteSuchenHinUndZurueck()
        ' Keeps the previous value so the Finally block can put it back, even when it was unset.
        Dim old = Environment.GetEnvironmentVariable("WELVOVIO_HOME")
        Dim home = Path.Combine(Path.GetTempPath(), "wv-home-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WELVOVIO_HOME", home)
        Try
            ' Reloads from disk on every call, so each assertion sees what was actually persisted.
            Dim keys = Function() SavedSearches.Load().Select(Function(s) s.Key).ToArray()
            Assert.Empty(keys())
            SavedSearches.Save(New SavedSearch With {.Key = 1})
            SavedSearches.Save(New SavedSearch With {.Key = 2})
            ' Saving key 1 again replaces the entry instead of adding a second one, and it keeps
            ' its position before key 2.
            SavedSearches.Save(New SavedSearch With {.Key = 1})
            Assert.Equal({1, 2}, keys())
            SavedSearches.Delete(1)
            ' Deleting a key that does not exist is expected to pass without an error.
            SavedSearches.Delete(9)
            Assert.Equal({2}, keys())
            ' Eine unlesbare Datei wird nicht mit dem neuen Eintrag allein ueberschrieben.
            File.WriteAllText(Paths.SavedSearches, "[ kaputt")
            ' Save reads the existing file first, so unreadable content throws instead of being
            ' overwritten.
            Assert.ThrowsAny(Of JsonException)(Sub() SavedSearches.Save(New SavedSearch With {.Key = 3}))
            Assert.Equal("[ kaputt", File.ReadAllText(Paths.SavedSearches))
        Finally
            Environment.SetEnvironmentVariable("WELVOVIO_HOME", old)
            If Directory.Exists(home) Then Directory.Delete(home, True)
        End Try
    End Sub
End Class
