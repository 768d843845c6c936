Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports WelvoVio.Core
Imports WelvoVio.Licensing

Public NotInheritable Class AppHost
    Private Shared _store As ConfigStore
    Private Shared _logProvider As FileLoggerProvider

    Public Shared Property Config As AppConfig
    Public Shared Property Db As Database
    Public Shared Property Search As SearchService
    Public Shared Property Repository As IndexRepository
    Public Shared Property Geo As GeoRepository
    ''' <summary>Strukturiertes Logging in eine Datei. Vor Initialize ist es ein NullLogger.</summary>
    Public Shared Property Log As ILogger = NullLogger.Instance

    ''' <summary>Ob die Datenbank erreichbar/initialisiert ist.</summary>
    Public Shared Property DatabaseAvailable As Boolean

    ''' <summary>
    ''' Ueberwacht den Status von Index-, Embedding- und Watcher-Diensten
    ''' und stellt einen persistenten Fehlerzustand fuer die Statusleiste bereit.
    ''' </summary>
    Public Shared Property Status As StatusMonitor

    ''' <summary>
    ''' Laufzeit-Lizenzpruefung. Wird nach dem Start per
    ''' <see cref="WelvoVio.Core.LicenseGuard.StartMonitoringAsync"/> initialisiert.
    ''' Enthaelt den Portal-Override fuer CheckAccess, damit Instanzen mit
    ''' <c>PortalUrlOverride</c> denselben Mandanten bei allen Zugriffsgates
    ''' antreffen wie in der Settings-Organisationssektion.
    ''' </summary>
    Public Shared ReadOnly Property License As New LicenseGuard() With {
        .PortalOverride = Function() Config?.PortalUrlOverride
    }

    ''' <summary>Die in der Assembly eingebettete Versionsnummer der laufenden Instanz.</summary>
    Public Shared ReadOnly Property CurrentVersion As Version = GetType(AppHost).Assembly.GetName().Version

    Public Shared Event ConfigChanged As EventHandler

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Logging starts first so later failures are recorded, and Config is loaded before
    ''' ConnectDatabase because that method reads Config.Database.
    ''' </summary>
    Public Shared Sub Initialize()
        _logProvider = New FileLoggerProvider("app")
        Log = _logProvider.CreateLogger("WelvoVio.App")
        _store = New ConfigStore()
        Config = _store.Load()
        ConnectDatabase()

        ' Laufzeit-Konfigurationsaenderungen (z. B. Ring-Update) live uebernehmen.
        AddHandler _store.Changed,
            Sub(s, e)
                ' The old database settings are captured before reloading so the reconnect happens
                ' only when connection fields differ; other setting changes keep the open
                ' database.
                Dim prev = Config.Database
                Config = _store.Load()
                If Not SameDb(prev, Config.Database) Then ConnectDatabase()
                RaiseEvent ConfigChanged(Nothing, EventArgs.Empty)
            End Sub
        ' If watching fails, the loaded settings still apply but later file changes are not picked
        ' up live.
        Try
            _store.StartWatching()
        Catch ex As Exception
            Log.LogWarning("Konfigurationsueberwachung nicht moeglich: {Msg}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only these five fields count, so a changed password alone forces a reconnect while any other
    ''' field does not.
    ''' </summary>
    Private Shared Function SameDb(a As DatabaseConfig, b As DatabaseConfig) As Boolean
        Return a.Host = b.Host AndAlso a.Port = b.Port AndAlso a.Database = b.Database AndAlso
               a.Username = b.Username AndAlso a.Password = b.Password
    End Function

    Private Shared Sub ConnectDatabase()
        Try
            Db?.Dispose()
            Db = New Database(Config.Database)
            Search = New SearchService(Db)
            Repository = New IndexRepository(Db)
            Geo = New GeoRepository(Db)
            ' Running on the thread pool lets the schema task finish without the blocked calling
            ' thread's synchronization context; the caller waits here until it completes or
            ' throws.
            Task.Run(Function() Db.EnsureSchemaAsync()).GetAwaiter().GetResult()
            DatabaseAvailable = True
        Catch ex As Exception
            ' Any failure while connecting or ensuring the schema lands here, so callers must
            ' check DatabaseAvailable rather than assume Db works.
            DatabaseAvailable = False
            Log.LogError(ex, "Datenbank nicht erreichbar")
        End Try
    End Sub

    Private Shared _availableUpdate As UpdateManifest

    ''' <summary>
    ''' Neuestes bekanntes Update-Manifest (gesetzt vom Background-Update-Poller
    ''' oder direkt ueber den "Check for Updates"-Billboard-Button).
    ''' <c>Nothing</c>, solange kein Update verfuegbar ist.
    ''' </summary>
    Public Shared ReadOnly Property AvailableUpdate As UpdateManifest
        Get
            Return _availableUpdate
        End Get
    End Property

    ''' <summary>Ausgeloest, sobald <see cref="AvailableUpdate"/> auf einen anderen Wert gesetzt wird.</summary>
    Public Shared Event AvailableUpdateChanged As EventHandler

    Public Shared Sub SetAvailableUpdate(update As UpdateManifest)
        ' Manifests are compared by Version only, so one with the same version is not stored and
        ' raises no event.
        If update?.Version = AvailableUpdate?.Version Then Return
        _availableUpdate = update
        RaiseEvent AvailableUpdateChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub SaveConfig(cfg As AppConfig)
        _store.Save(cfg)
        Config = cfg
        RaiseEvent ConfigChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The null checks let Shutdown run even when Initialize never did.
    ''' </summary>
    Public Shared Sub Shutdown()
        _store?.Dispose()
        Db?.Dispose()
        _logProvider?.Dispose()
    End Sub
End Class
