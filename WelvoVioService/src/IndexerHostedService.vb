Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging
Imports WelvoVio.Core
Imports WelvoVio.Indexing
Imports WelvoVio.Licensing

''' <summary>
'''     Hostet den Indexer: beim Start das Schema sichern, den Geocoder laden und
'''     danach den IndexCoordinator starten. Die Lizenz wird im Intervall
'''     ueberprueft: aendert sich ihr Zustand, wird die Indexierung angehalten bzw.
'''     fortgesetzt. Ist die Indexierung angehalten, wird der Zustand ueber die
'''     Datenbank an die GUI gemeldet (<see cref="IndexRepository.WriteStatusAsync"/>).
''' </summary>
Public Class IndexerHostedService
    Inherits BackgroundService

    ''' <summary>
    ''' The licence is re-evaluated on every pass of the loop in RunLicensedAsync, so starting
    ''' or pausing indexing lags a licence change by up to 10 seconds.
    ''' </summary>
    Private Shared ReadOnly LicenseInterval As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    '''     Frist, nach der die Lizenz-Zeit spaetestens erneut gesetzt wird (siehe
    '''     <see cref="LicenseGuard.TouchTime"/>).
    ''' </summary>
    Private Shared ReadOnly TimeInterval As TimeSpan = TimeSpan.FromMinutes(10)

    Private ReadOnly _log As ILogger(Of IndexerHostedService)

    Private _store As ConfigStore
    Private _db As Database
    Private _coordinator As IndexCoordinator

    Public Sub New(log As ILogger(Of IndexerHostedService))
        _log = log
    End Sub

    ''' <summary>
    '''     Die Konfiguration hat sich geaendert: sie wird neu geladen und an den
    '''     IndexCoordinator uebergeben.
    ''' </summary>
    Private Sub OnConfigChanged(sender As Object, e As EventArgs)
        Try
            _log.LogInformation("Konfiguration geaendert, wird neu geladen")
            ' The coordinator is Nothing before a valid licence is seen and while indexing is
            ' paused. The change is then dropped, but a new coordinator loads the current
            ' configuration when it is created.
            _coordinator?.ApplyConfig(_store.Load(), False)
        Catch ex As Exception
            _log.LogError(ex, "Konfiguration konnte nicht uebernommen werden")
        End Try
    End Sub

    ''' <summary>
    '''     Laedt den Ortsdaten-Geocoder in einem Worker-Thread. Fehlen die Ortsdaten
    '''     oder schlaegt das Laden fehl, wird Nothing geliefert und die Indexierung
    '''     laeuft ohne Ortsnamen weiter.
    ''' </summary>
    Private Async Function LoadGeoDataAsync(ct As CancellationToken) As Task(Of ReverseGeocoder)
        'Ohne Ortsdaten gehen die Fotos ohne Ortsnamen in den Index.
        If Not GeoDataFiles.Exists(Nothing) Then
            _log.LogWarning("Ortsdaten fehlen ({Dir}) - Fotos werden ohne Ortsnamen " &
                            "indexiert", GeoDataFiles.DefaultDirectory)
            Return Nothing
        End If
        Try
            Dim sw = Stopwatch.StartNew()
            Dim version = GeoDataFiles.ReadVersion(Nothing)
            'Ortsdaten versionsgesteuert in die Datenbank importieren
            Dim imported = Await New GeoRepository(_db).ImportIfNeededAsync(
                GeoDataFiles.EnumeratePlaces(Nothing, True), GeoDataFiles.ReadRegions(Nothing).Values, version, ct)
            If imported Then
                _log.LogInformation("Ortsdaten {Version} in die Datenbank importiert ({Ms} ms)",
                    version, sw.ElapsedMilliseconds)
            End If
            sw.Restart()
            ' Loading runs on the thread pool. The token only prevents the start; it does not
            ' abort a load already running.
            Dim geocoder = Await Task.Run(Function() ReverseGeocoder.LoadDefault(Nothing), ct)
            _log.LogInformation("Ortszuordnung bereit: {Count} Orte ({Ms} ms)",
                geocoder.PlaceCount, sw.ElapsedMilliseconds)
            Return geocoder
        Catch ex As Exception When Not ct.IsCancellationRequested
            _log.LogError(ex, "Ortsdaten konnten nicht geladen werden")
            Return Nothing
        End Try
    End Function

    Public Overrides Async Function StopAsync(cancellationToken As CancellationToken) As Task
        _log.LogInformation("WelvoVio-Indexer wird beendet")
        ' Disposing the store first stops further change events. The database is disposed
        ' last, after the base StopAsync has waited for ExecuteAsync to finish with it.
        _store?.Dispose()

        If _coordinator IsNot Nothing Then
            Await _coordinator.StopAsync()
            _coordinator.Dispose()
        End If

        Await MyBase.StopAsync(cancellationToken)
        _db?.Dispose()
    End Function

    Protected Overrides Async Function ExecuteAsync(stoppingToken As CancellationToken) As Task
        ' Three fields only, e.g. 1.4.2 for assembly version 1.4.2.0.
        Dim version = GetType(IndexerHostedService).Assembly.GetName().Version.ToString(3)
        _log.LogInformation("WelvoVio-Indexer {Version} startet (Konfiguration: {Config})",
            version, AppPaths.ConfigFile)

        _store = New ConfigStore(Nothing)
        Dim config = _store.Load()
        ' Only the coordinator receives later configuration changes, so this connection
        ' setting is read once per process.
        _db = New Database(config.Database)

        ' Ohne erreichbare Datenbank geht gar nichts - so lange erneut versuchen,
        ' bis das Schema gesichert ist.
        Dim attempt = 0
        Do
            Try
                Await _db.EnsureSchemaAsync(stoppingToken)
                Exit Do
            Catch ex As Exception When Not stoppingToken.IsCancellationRequested
                attempt += 1
                _log.LogWarning("Datenbank nicht erreichbar (Versuch {N}): {Msg}",
                    attempt, ex.Message)
            End Try
            ' The wait grows 5, 10, 15 ... seconds and is capped at 60 from the 12th attempt
            ' on. A stop during the wait ends ExecuteAsync with OperationCanceledException.
            Await Task.Delay(TimeSpan.FromSeconds(Math.Min(60, 5 * attempt)),
                stoppingToken)
        Loop

        Dim repo As New IndexRepository(_db)

        ' Geocoder laden, danach Konfigurationsaenderungen beobachten und die
        ' lizenzgepruefte Indexierung starten.
        Dim geocoder = Await LoadGeoDataAsync(stoppingToken)

        ' This is registered only after the geocoder has loaded. Earlier changes need no
        ' event, because a coordinator loads the configuration when it is created.
        AddHandler _store.Changed, AddressOf OnConfigChanged
        _store.StartWatching()

        Try
            ' Only cancellation from stoppingToken is swallowed. Any other exception leaves
            ' ExecuteAsync to the host.
            Await RunLicensedAsync(repo, geocoder, version, stoppingToken)
        Catch ex As OperationCanceledException When stoppingToken.IsCancellationRequested
            ' regulaeres Herunterfahren
        End Try
    End Function

    ''' <summary>
    '''     Lizenzgepruefte Aufnahme: prueft fortlaufend und reicht Zustandswechsel an den
    '''     IndexCoordinator weiter, statt die Indexierung nur einmal beim Start
    '''     zu entscheiden.
    ''' </summary>
    Private Async Function RunLicensedAsync(repo As IndexRepository,
                                            geocoder As ReverseGeocoder,
                                            version As String,
                                            ct As CancellationToken) As Task
        Dim guard As New LicenseGuard(Nothing, Nothing, Nothing, Nothing)
        Dim lastState As String = Nothing
        ' Ablauf der gesetzten Lizenz-Zeit und zuletzt gesehene Schreibzeit der
        ' Lizenz-Datei.
        Dim touchedUntil As DateTime = DateTime.MinValue
        ' MinValue forces TouchTime on the first pass.
        Dim lastFileTime As DateTime = DateTime.MinValue

        While Not ct.IsCancellationRequested

            ' Lizenz-Zeit erneuern, wenn die Frist abgelaufen ist, die Lizenz-Datei
            ' geaendert wurde oder die Frist weiter als ein Intervall in der Zukunft liegt.
            Dim fileTime = File.GetLastWriteTimeUtc(guard.FilePath)
            ' The third condition can only hold if the clock went backwards, since
            ' touchedUntil is set to at most now plus TimeInterval.
            If DateTime.UtcNow >= touchedUntil OrElse
               fileTime <> lastFileTime OrElse
               touchedUntil - DateTime.UtcNow > TimeInterval Then
                guard.TouchTime()
                lastFileTime = fileTime
                touchedUntil = DateTime.UtcNow + TimeInterval
            End If

            Dim status = guard.Evaluate()

            ' Aenderung melden
            Dim text = LicenseGuard.Describe(status)
            ' Each changed description is logged once, not on every 10-second pass.
            If text <> lastState Then
                lastState = text
                _log.LogInformation("Lizenz: {State} {Text} {Reason}",
                    status.State, text, status.Reason)
            End If

            If status.CanIndex Then
                If _coordinator Is Nothing Then
                    ' Lizenz gueltig: Indexierung starten
                    Dim coordinator = New IndexCoordinator(repo, _store.Load(), _log, version) With {
                        .Geocoder = geocoder
                    }
                    coordinator.Start()
                    _coordinator = coordinator
                End If
            Else
                If _coordinator IsNot Nothing Then
                    'Lizenz ungueltig: Indexierung anhalten
                    _log.LogWarning("Indexierung angehalten: {Text}", text)
                    Dim c = _coordinator
                    ' The field is cleared before stopping, so OnConfigChanged no longer
                    ' reaches the instance being shut down.
                    _coordinator = Nothing
                    Await c.StopAsync()
                    c.Dispose()
                End If

                'Status an die GUI melden - eine ausgefallene Datenbank unterbricht die
                'Pruefung nicht
                Try
                    ' While paused, this is written on every pass, not only when the state
                    ' changes.
                    Await repo.WriteStatusAsync(New IndexerStatus() With {
                        .State = text,
                        .Version = version
                    }, ct)
                Catch ex As Exception When Not ct.IsCancellationRequested
                    _log.LogWarning("Status: {Msg}", ex.Message)
                End Try
            End If

            ' Cancellation throws here and is caught in ExecuteAsync.
            Await Task.Delay(LicenseInterval, ct)
        End While
    End Function
End Class
