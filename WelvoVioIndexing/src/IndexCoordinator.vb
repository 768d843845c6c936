' Keeps a file index in step with a set of watched folders, each tracked by a RootState that holds
' its watcher, reachability and scan times. Watcher events put file paths into _pending with a due
' time. DebounceLoopAsync moves due paths through Enqueue into _work, where several
' WorkerLoopAsync tasks hand them to FileIndexer and reschedule files that fail with
' RetryLaterException. Folders go through _rescans to a single RescanLoopAsync, whose
' ReconcileAsync walks the tree, enqueues new or changed files and deletes vanished entries.
' MaintenanceLoopAsync restarts lost watchers, requests periodic rescans and writes a status
' snapshot, while ApplyConfig adds or drops roots, renews network logons and wakes
' CleanupLoopAsync.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports System.Threading.Channels
Imports WelvoVio.Core
Imports Microsoft.Extensions.Logging

' Drei Entkopplungsstufen bremsen den Puls des Dateisystems:
' _pending: setzt bzw. ueberschreibt ein Ereignis mit Frist (UTC Zeit + 2 sec),
'           nachfolgende Ereignisse auf dieser Datei verlaengern die Frist.
' Schleife extrahiert abgelaufene Pending-Elemente und fuegt die Datei in _work ein.
' _work:    liefert eindeutige Dateinamen an Worker-Tasks.
'           _queued markiert, dass eine Datei momentan in der Schlange steht.
Public Class IndexCoordinator
    Implements IDisposable

    ' pro wurzel
    Private Class RootState
        ''' <summary>
        ''' Mutable per-root record shared by watcher callbacks, the maintenance loop, reconciles
        ''' and BuildStatus without any locking; fields are read and written individually.
        ''' </summary>
        Public Path As String
        Public IsNetwork As Boolean
        Public Watcher As FileSystemWatcher
        ''' <summary>
        ''' Set to the current time when the root is added, so the periodic rescan interval counts
        ''' from then; the first scan comes from the explicit RequestRescan in ApplyConfig instead.
        ''' </summary>
        Public LastScan As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Set after a watcher error or after a watcher was restarted; the maintenance loop clears
        ''' it and queues a full rescan of the root.
        ''' </summary>
        Public ScanRequested As Boolean
        ''' <summary>
        ''' Only ProbeRoot sets this True and only SetUnreachable sets it False.
        ''' </summary>
        Public Reachable As Boolean
        Public Message As String = "Wird geprueft ..."
        Public FileCount As Long = -1          ' -1 : noch nicht gezaehlt
        Public LastFullScanUtc As DateTime?    ' letzter vollstaendiger Index-Abgleich
        ''' <summary>
        ''' Last warning text written to the log for this root, so SetUnreachable logs each distinct
        ''' reason once; a successful probe clears it.
        ''' </summary>
        Public LastLoggedMessage As String
    End Class

    ''' <summary>
    ''' AddOrUpdate returns the new failure count, so counts 1 to 5 reschedule the file and the
    ''' sixth consecutive RetryLaterException drops it with a warning.
    ''' </summary>
    Private Const MaxRetries As Integer = 5

    Private ReadOnly _repo As IndexRepository
    Private ReadOnly _indexer As FileIndexer
    Private ReadOnly _log As ILogger
    Private ReadOnly _version As String
    ''' <summary>
    ''' Both are replaced as whole objects by ApplyConfig while the loops run; readers on other
    ''' threads use whichever instance is current at that moment.
    ''' </summary>
    Private _cfg As AppConfig
    Private _matcher As ExclusionMatcher

    ' roots
    Private ReadOnly _roots As New ConcurrentDictionary(Of String, RootState)(StringComparer.OrdinalIgnoreCase)
    ' pending -> work -> retries
    Private ReadOnly _pending As New ConcurrentDictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Consecutive RetryLaterException count per path; removed after a successful pass or when the
    ''' limit is reached.
    ''' </summary>
    Private ReadOnly _retries As New ConcurrentDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ' verhindert, dass ein pfad in der queue doppelt auftaucht, parallelworker
    Private ReadOnly _queued As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)

    ' Entkopplung:
    '   Debounce-Schleife "entprallt" Ereignisse
    '   Arbeits-Schlange enthaelt die Dateipfade
    '   Abgleich-Schlange empfaengt Ordner; fuer Ereignisverluste unter Netzwerklast
    Private ReadOnly _work As Channel(Of String) = Channel.CreateUnbounded(Of String)()
    ''' <summary>
    ''' Not de-duplicated: a folder requested twice is reconciled twice, one after another, by the
    ''' single RescanLoopAsync task.
    ''' </summary>
    Private ReadOnly _rescans As Channel(Of String) = Channel.CreateUnbounded(Of String)()

    ''' <summary>
    ''' ApplyConfig assigns new lists here instead of changing these, so IsWatched and CleanupAsync
    ''' on other threads see either the old or the new list as a whole.
    ''' </summary>
    Private _watchedRoots As New List(Of String)()
    Private _excludedPaths As New List(Of String)()

    ''' <summary>
    ''' Only a wake-up signal; the Boolean value is never looked at.
    ''' </summary>
    Private ReadOnly _cleanups As Channel(Of Boolean) = Channel.CreateUnbounded(Of Boolean)()
    ' Statusfeld der Bereinigung
    Private _cleanupText As String

    ''' <summary>
    ''' Quiet time after the last event before a file is enqueued; with the 500 ms poll of
    ''' DebounceLoopAsync a file reaches _work between 2 and about 2.5 seconds after its last event.
    ''' </summary>
    Public Shared ReadOnly DebounceDelay As TimeSpan = TimeSpan.FromSeconds(2)
    ''' <summary>
    ''' Wait before retrying a file whose indexing threw RetryLaterException.
    ''' </summary>
    Private Shared ReadOnly RetryDelay As TimeSpan = TimeSpan.FromSeconds(30)
    ''' <summary>
    ''' Number of ids per DeleteOutsideAsync call and the batch size passed to PurgeWordsAsync, so
    ''' the cleanup status text can move forward between batches.
    ''' </summary>
    Private Const CleanupBatch As Integer = 100

    ''' <summary>
    ''' Created in Start; OnDeleted, OnRenamed and RunSafe read it, so they rely on Start having run
    ''' first.
    ''' </summary>
    Private _cts As CancellationTokenSource
    Private ReadOnly _tasks As New List(Of Task)()

    Private _state As String = "Start" ' Statuszeile
    Private _lastFile As String
    Private _lastError As String
    ''' <summary>
    ''' Incremented in the worker's Finally for every dequeued path, including skipped and failed
    ''' ones; BuildStatus resets it when nothing is queued, active or scanning.
    ''' </summary>
    Private _progressDone As Long                ' gezaehlte Eintraege der Stapelabarbeit
    ''' <summary>
    ''' Raised before and lowered after each item, so queue length plus active also covers paths
    ''' already removed from _queued but not finished.
    ''' </summary>
    Private _active As Integer                   ' parallele Worker
    ''' <summary>
    ''' Zero means no batch is running; MarkBatchStart writes only over zero, so the first event of
    ''' a burst fixes the start time until BuildStatus sees the idle state and zeroes it.
    ''' </summary>
    Private _batchStartedTicks As Long           ' Start dieses Bearbeitungsstapels (leere Queue -> leerer Start)
    Private _scanFolder As String                ' Name eines aktuell abgeglichenen Ordners
    ''' <summary>
    ''' Counts distinct files seen by the running reconcile; reset to zero at the start of each
    ''' ReconcileAsync.
    ''' </summary>
    Private _scanFiles As Long                   ' Dateizahl des Abgleichs

    ''' <summary>
    ''' Share root to "user|protected password" for shares this class connected with stored
    ''' credentials; a share without an entry has no connection made here.
    ''' </summary>
    Private ReadOnly _connections As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Share root to the credential key that was refused or could not be decrypted;
    ''' EnsureNetworkAccess does not try that key again until ApplyConfig clears the map after a
    ''' credential change.
    ''' </summary>
    Private ReadOnly _rejected As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Serialises EnsureNetworkAccess, so connect and disconnect calls for a share never interleave
    ''' between the watcher, maintenance and rescan threads.
    ''' </summary>
    Private ReadOnly _netLock As New Object()

    ' statusfortschritt des Woerterverzeichnisses
    Private _wordProgress As Integer = 100

    ''' <summary>
    ''' Passes straight through to the indexer's geocoder; nothing is stored in this class.
    ''' </summary>
    Public Property Geocoder As ReverseGeocoder
        Get
            Return _indexer.Geocoder
        End Get
        Set(value As ReverseGeocoder)
            _indexer.Geocoder = value
        End Set
    End Property

    ''' <summary>
    ''' Paths waiting in the debounce map plus paths enqueued but not yet taken by a worker; a path
    ''' scheduled again while still queued sits in both and is counted twice.
    ''' </summary>
    Public ReadOnly Property QueueLength As Integer
        Get
            Return _queued.Count + _pending.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds the indexer from the same repository, config and logger and hooks TokenForFile as its
    ''' TokenProvider, so the indexer asks this class which account to read each file under; nothing
    ''' runs until Start.
    ''' </summary>
    Public Sub New(repo As IndexRepository, cfg As AppConfig, log As ILogger, version As String)
        _repo = repo
        _log = log
        _version = version
        _cfg = cfg
        _matcher = New ExclusionMatcher(cfg)
        _indexer = New FileIndexer(repo, cfg, log)
        _indexer.TokenProvider = AddressOf TokenForFile
    End Sub

    ''' <summary>
    ''' Creates the cancellation source first, because ApplyConfig below starts watchers whose
    ''' handlers read _cts.
    ''' </summary>
    Public Sub Start()
        _cts = New CancellationTokenSource()
        Dim ct = _cts.Token
        For i = 1 To Math.Max(1, _cfg.IndexerThreads)
            ' Starts IndexerThreads workers, at least one even when the setting is zero or
            ' negative; each lambda captures the token of this Start call.
            _tasks.Add(Task.Run(Function() WorkerLoopAsync(ct)))
        Next
        _tasks.Add(Task.Run(Function() RescanLoopAsync(ct)))
        _tasks.Add(Task.Run(Function() DebounceLoopAsync(ct)))
        _tasks.Add(Task.Run(Function() MaintenanceLoopAsync(ct)))
        _tasks.Add(Task.Run(Function() BackfillWordsAsync(ct)))
        ' The initial apply starts a watcher and queues a rescan for every active root; the
        ' cleanup signal it writes waits in the unbounded channel until the cleanup loop, started
        ' next, drains it and runs its first pass.
        ApplyConfig(_cfg, True)
        ' Bereinigung anstossen
        _tasks.Add(Task.Run(Function() CleanupLoopAsync(ct)))
    End Sub

    ''' <summary>
    ''' Compares the new config with the current one before replacing it: a change in exclusions
    ''' forces a rescan of every kept root, and a change in any credential field reconnects network
    ''' roots; on the initial call both flags stay False and the indexer is not reconfigured.
    ''' </summary>
    Public Sub ApplyConfig(cfg As AppConfig, Optional initial As Boolean = False)
        ' SequenceEqual is order-sensitive, so merely reordering exclusion entries also counts as
        ' a change and triggers rescans.
        Dim matcherChanged = Not initial AndAlso
          (Not cfg.ExcludedFolderNames.SequenceEqual(_cfg.ExcludedFolderNames, StringComparer.OrdinalIgnoreCase) OrElse
           Not cfg.ExcludedFilePatterns.SequenceEqual(_cfg.ExcludedFilePatterns, StringComparer.OrdinalIgnoreCase) OrElse
           Not cfg.ActiveExclusions().SequenceEqual(_cfg.ActiveExclusions(), StringComparer.OrdinalIgnoreCase))
        ' Credentials are compared as one joined string of server, logged-on-user flag, user name
        ' and protected password per entry.
        Dim ncredsChanged = Not initial AndAlso CredentialsKey(cfg) <> CredentialsKey(_cfg)
        _cfg = cfg
        _matcher = New ExclusionMatcher(cfg)
        If Not initial Then
            _indexer.ApplyConfig(cfg)
        End If

        Dim roots = cfg.ActiveRoots()
        Dim excluded = cfg.ActiveExclusions()
        _excludedPaths = excluded
        _watchedRoots = roots
        ' Removed roots lose their watcher here; their index entries are removed later by the
        ' cleanup pass signalled below.
        For Each path As String In _roots.Keys.ToList() ' wurzeln entfernung
            If Not roots.Contains(path, StringComparer.OrdinalIgnoreCase) Then
                Dim gone As RootState = Nothing
                If _roots.TryRemove(path, gone) Then
                    gone.Watcher?.Dispose() ' stoppt überwachung
                    _log.LogInformation("Ordner nicht mehr ueberwacht: {Root}", path)
                End If
            End If
        Next

        ' Debounce entries no longer under a watched, non-excluded folder are dropped; paths
        ' already in _work are filtered by the worker's own IsWatched check instead.
        For Each key As String In _pending.Keys.Where(Function(x) Not IsWatched(x)).ToList()
            Dim removed As DateTime
            _pending.TryRemove(key, removed)
        Next
        ' Written on every call, including the initial one, so the index is checked against the
        ' new roots and exclusions each time.
        _cleanups.Writer.TryWrite(True)

        ' A new root gets a watcher attempt and an immediate full rescan; if the watcher cannot
        ' start, Watcher stays Nothing and the maintenance loop tries again once a minute.
        For Each path As String In roots
            If Not _roots.ContainsKey(path) Then ' hinzufuegen, wurzel (ueberwachung start)
                Dim rs = New RootState With {.Path = path, .IsNetwork = PathUtil.IsNetworkPath(path), .LastScan = DateTime.UtcNow}
                _roots(path) = rs
                TryStartWatcher(rs)
                RequestRescan(path)
                _log.LogInformation("Ordner ueberwacht: {Root} (Netzwerk: {Net})", path, rs.IsNetwork)
            ElseIf matcherChanged Then
                ' An existing root is reconciled again after an exclusion change so newly allowed
                ' files get indexed; entries that became excluded are removed by the cleanup pass.
                RequestRescan(path)
            End If
        Next
        ' erfolglose anmeldungen vergessen, neu einbinden
        If ncredsChanged Then
            ' Forgetting rejected keys lets EnsureNetworkAccess try each share again with the new
            ' credentials.
            _rejected.Clear()
            _log.LogInformation("Netzwerk-Anmeldedaten geaendert")
            ' Every network root is logged on again; only roots without a watcher also get one
            ' started and, when the probe succeeded, a rescan.
            For Each rs As RootState In _roots.Values.Where(Function(r) r.IsNetwork).ToList()
                EnsureNetworkAccess(rs)
                If rs.Watcher Is Nothing Then
                    TryStartWatcher(rs)
                    If rs.Reachable Then
                        RequestRescan(rs.Path)
                    End If
                End If
            Next
        End If
    End Sub

    ' Ist ein pfad noch immer ueberwacht?
    Private Function IsWatched(path As String) As Boolean
        ' True when the path lies under at least one active root and under no excluded path
        ' according to PathUtil.IsUnder; reads the current list fields, so it follows the latest
        ' ApplyConfig.
        Return _watchedRoots.Any(Function(r) PathUtil.IsUnder(path, r)) AndAlso Not _excludedPaths.Any(Function(x) PathUtil.IsUnder(path, x))
    End Function

    ''' <summary>
    ''' Produces a string that differs whenever any credential entry or their order differs, used
    ''' only for change detection in ApplyConfig.
    ''' </summary>
    Private Shared Function CredentialsKey(cfg As AppConfig) As String
        Return If(cfg.NetworkCredentials Is Nothing, "",
          String.Join(";", cfg.NetworkCredentials.Select(Function(c) c.Server & "|" & c.UseLoggedOnUser & "|" & c.Username & "|" & c.ProtectedPassword)))
    End Function

    ''' <summary>
    ''' Cancels the loops, stops watchers and drops share connections without waiting for the tasks;
    ''' StopAsync does the same and also awaits them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _cts?.Cancel()
        For Each rs In _roots.Values
            rs.Watcher?.Dispose()
        Next
        DisconnectAll()
        _cts?.Dispose()
    End Sub

    ''' <summary>
    ''' Ensures a network root's share is connected under the configured account and returns False
    ''' when logon is impossible; local roots, paths without a share root, and roots using the
    ''' logged-on user or having no stored credential return True after dropping any connection made
    ''' here earlier.
    ''' </summary>
    Private Function EnsureNetworkAccess(rs As RootState) As Boolean
        If Not rs.IsNetwork Then Return True
        Dim share = NetworkShare.ShareRoot(rs.Path)
        If share Is Nothing Then Return True ' kein UNC-Pfad -> kein Netzwerk
        Dim cred = _cfg.FindCredential(rs.Path)
        SyncLock _netLock
            Dim conn As String = Nothing
            _connections.TryGetValue(share, conn) ' conn IsNot Nothing heisst: mit Anmeldedaten verbunden
            If cred Is Nothing OrElse cred.UseLoggedOnUser Then
                If conn IsNot Nothing Then
                    NetworkShare.Disconnect(share)
                    _connections.TryRemove(share, conn)
                End If
                Return True
            End If
            Dim key = cred.Username & "|" & cred.ProtectedPassword
            ' Already connected with exactly this user and password, so nothing needs to change.
            If conn = key Then Return True
            Dim bad As String = Nothing
            ' This exact key was refused before; trying again would only repeat a failed logon, so
            ' the root stays unreachable until the credentials change.
            If _rejected.TryGetValue(share, bad) AndAlso bad = key Then
                Return False
            End If
            ' A connection under other credentials is removed before connecting with the new ones.
            If conn IsNot Nothing Then
                NetworkShare.Disconnect(share)
                _connections.TryRemove(share, conn)
            End If

            ' A Nothing result counts as undecryptable; recording the key as rejected prevents
            ' further attempts with it.
            Dim password = SecretProtector.Unprotect(cred.ProtectedPassword)
            If password Is Nothing Then
                SetUnreachable(rs, "Gespeichertes Passwort kann nicht entschluesselt werden - bitte in den Einstellungen neu eingeben")
                _rejected(share) = key
                Return False
            End If
            Dim res = NetworkShare.Connect(share, cred.Username, password)
            If res = NetworkShare.ERROR_SESSION_CREDENTIAL_CONFLICT Then ' erneuter Versuch mit frischer Verbindung
                NetworkShare.Disconnect(share)
                res = NetworkShare.Connect(share, cred.Username, password)
            End If
            ' Zero is success; the key is stored so the next call returns early.
            If res = 0 Then
                _connections(share) = key
                _log.LogInformation("Netzwerkanmeldung an {Share} als {User} erfolgreich", share, cred.Username)
                Return True
            End If
            ' Only access-denied and logon-failure results are remembered as rejected; any other
            ' error code is tried again on the next call.
            If res = NetworkShare.ERROR_ACCESS_DENIED OrElse res = NetworkShare.ERROR_LOGON_FAILURE Then
                _rejected(share) = key
            End If
            SetUnreachable(rs, $"Anmeldung als '{cred.Username}' fehlgeschlagen: {NetworkShare.ErrorText(res)}")
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Disconnects only the shares this class connected with stored credentials, working on a
    ''' snapshot of the keys.
    ''' </summary>
    Private Sub DisconnectAll()
        For Each s In _connections.Keys.ToList()
            NetworkShare.Disconnect(s)
        Next
        _connections.Clear()
    End Sub

    Private Function UsesLoggedOnUser(path As String) As Boolean
        Dim cred = _cfg.FindCredential(path)
        Return cred IsNot Nothing AndAlso cred.UseLoggedOnUser
    End Function

    ''' <summary>
    ''' Nothing means no specific token is required for this path; for logged-on-user paths a
    ''' missing session throws NoLoggedOnUserException so each caller decides whether to skip, fail
    ''' or retry.
    ''' </summary>
    Private Function UserTokenFor(path As String) As Microsoft.Win32.SafeHandles.SafeAccessTokenHandle
        If Not UsesLoggedOnUser(path) Then Return Nothing
        Dim token = LoggedOnUser.GetToken()
        If token Is Nothing Then Throw New NoLoggedOnUserException()
        Return token
    End Function

    ''' <summary>
    ''' With no logged-on user the file is treated as not existing.
    ''' </summary>
    Private Function FileExistsForRoot(root As String, path As String) As Boolean
        Try
            Return LoggedOnUser.RunAs(UserTokenFor(root), Function() File.Exists(path))
        Catch ex As NoLoggedOnUserException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used by the indexer as TokenProvider; turning a missing session into RetryLaterException
    ''' makes the worker reschedule the file instead of logging it as a failure.
    ''' </summary>
    Private Function TokenForFile(path As String) As Microsoft.Win32.SafeHandles.SafeAccessTokenHandle
        Try
            Return UserTokenFor(path)
        Catch ex As NoLoggedOnUserException
            Throw New RetryLaterException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' A root counts as reachable when its entry list can be opened under the right identity; the
    ''' MoveNext result is discarded, so an empty folder also passes.
    ''' </summary>
    Private Function ProbeRoot(rs As RootState) As Boolean
        Try
            LoggedOnUser.RunAs(UserTokenFor(rs.Path), Function()
                                                         Using en = Directory.EnumerateFileSystemEntries(rs.Path).GetEnumerator()
                                                             Return en.MoveNext()
                                                         End Using
                                                     End Function)
            ' Recovery is logged only if an unreachable message had been logged before, so the
            ' first successful probe of a new root stays quiet.
            If Not rs.Reachable AndAlso rs.LastLoggedMessage IsNot Nothing Then
                _log.LogInformation("Ordner wieder erreichbar: {Root}", rs.Path)
            End If
            rs.Reachable = True
            rs.Message = Nothing
            rs.LastLoggedMessage = Nothing
            Return True
        Catch ex As UnauthorizedAccessException
            If UsesLoggedOnUser(rs.Path) Then
                SetUnreachable(rs, "Zugriff verweigert - der angemeldete Windows-Benutzer hat keine Leserechte auf diesen Ordner")
            ElseIf rs.IsNetwork AndAlso _cfg.FindCredential(rs.Path) Is Nothing Then
                SetUnreachable(rs, $"Zugriff verweigert - bitte unter 'Netzwerk-Anmeldung' Benutzer und Passwort fuer {NetworkShare.ServerName(rs.Path)} hinterlegen")
            Else
                SetUnreachable(rs, "Zugriff verweigert - das Konto hat keine Leserechte auf diesen Ordner")
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is System.Security.SecurityException OrElse TypeOf ex Is ArgumentException
            SetUnreachable(rs, "Nicht erreichbar: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Marks the root unreachable for the status display; logging happens only when the message
    ''' text changes, so a root failing every minute logs once per distinct reason.
    ''' </summary>
    Private Sub SetUnreachable(rs As RootState, message As String)
        rs.Reachable = False
        rs.Message = message
        If message <> rs.LastLoggedMessage Then ' jede Meldung nur einmal loggen
            rs.LastLoggedMessage = message
            _log.LogWarning("Ordner nicht erreichbar, neuer Versuch spaeter: {Root} - {Msg}", rs.Path, message)
        End If
    End Sub


    ' ---- Watcher und Aktualisierungs-Schlange -------------------------------

    Private Sub TryStartWatcher(rs As RootState)
        ' Does nothing when a watcher already runs or when share logon or probing fails; the
        ' maintenance loop calls this again later.
        If rs.Watcher IsNot Nothing Then Return
        If Not EnsureNetworkAccess(rs) Then Return ' auf Netz, Schutz vor Anmeldelockouts
        If Not ProbeRoot(rs) Then Return
        Dim fsw As FileSystemWatcher = Nothing
        Try
            ' A 64 KB buffer lowers the chance of overflow under bursts of events; an overflow is
            ' raised through the Error event, which leads to a full rescan of the root.
            fsw = New FileSystemWatcher With {
                .IncludeSubdirectories = True,
                .InternalBufferSize = 65536,
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or
                                NotifyFilters.Size Or NotifyFilters.LastWrite
            }
            ' Each handler captures the root path, so exclusion checks and token lookups use the
            ' root rather than the changed item.
            Dim path = rs.Path
            AddHandler fsw.Created, Sub(s, e) OnChanged(path, e.FullPath, True)
            AddHandler fsw.Changed, Sub(s, e) OnChanged(path, e.FullPath, False)
            AddHandler fsw.Deleted, Sub(s, e) OnDeleted(path, e.FullPath)
            AddHandler fsw.Renamed, Sub(s, e) OnRenamed(path, e.OldFullPath, e.FullPath)
            AddHandler fsw.Error, Sub(s, e) OnWatcherError(rs, e.GetException())
            ' Path and EnableRaisingEvents are set under the root's identity, so the watched
            ' directory is opened with that account's rights.
            LoggedOnUser.RunAs(UserTokenFor(rs.Path), Function()
                                                         fsw.Path = path
                                                         fsw.EnableRaisingEvents = True
                                                         Return True
                                                     End Function)
            ' Assigned only after the watcher runs; on any failure above it is disposed and
            ' Watcher stays Nothing.
            rs.Watcher = fsw
        Catch ex As Exception
            fsw?.Dispose()
            _log.LogWarning("Ueberwachung fuer {Root} konnte nicht gestartet werden: {Msg}", rs.Path, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on watcher threads; excluded paths are ignored, a newly created folder is reconciled as
    ''' a whole so files that arrived with it are found, a changed folder is ignored, and files are
    ''' debounced.
    ''' </summary>
    Private Sub OnChanged(root As String, fullPath As String, created As Boolean)
        If _matcher.IsExcludedPath(fullPath, root) Then Return
        ' Ist es ein Ordner?
        Dim isDir As Boolean
        ' A path that has vanished by now reports False here and is scheduled as a file.
        Try
            isDir = LoggedOnUser.RunAs(UserTokenFor(root), Function() Directory.Exists(fullPath))
        Catch ex As NoLoggedOnUserException
            Return
        End Try
        If isDir Then
            If created Then RequestRescan(fullPath)
            Return
        End If
        Schedule(fullPath, DebounceDelay)
    End Sub

    ''' <summary>
    ''' Cancels any pending index for the path and deletes both a file entry and everything stored
    ''' under it, because a deleted path can no longer be checked for being a folder; the repository
    ''' work runs in the background through RunSafe.
    ''' </summary>
    Private Sub OnDeleted(root As String, fullPath As String)
        Dim removed As DateTime
        _pending.TryRemove(fullPath, removed)
        Dim ct = _cts.Token
        RunSafe(Async Function()
                    Await _repo.DeleteFileAsync(fullPath, ct)
                    Await _repo.DeleteUnderAsync(fullPath, ct)
                End Function, "Loeschen " & fullPath)
    End Sub

    ''' <summary>
    ''' A rename into an excluded location becomes a delete, a rename out of one becomes a creation;
    ''' otherwise the stored entries are renamed and an existing file is reindexed only when its
    ''' extension changes, for example a.txt to a.md.
    ''' </summary>
    Private Sub OnRenamed(root As String, oldPath As String, newPath As String)
        Dim oldExcl = _matcher.IsExcludedPath(oldPath, root)
        Dim newExcl = _matcher.IsExcludedPath(newPath, root)
        Dim ct = _cts.Token

        If newExcl Then
            If Not oldExcl Then OnDeleted(root, oldPath)
            Return
        End If
        If oldExcl Then
            ' Treated like a creation, so a folder is reconciled and a file is debounced.
            OnChanged(root, newPath, created:=True)
            Return
        End If

        RunSafe(Async Function()
                    Await _repo.RenameAsync(oldPath, newPath, ct)
                    ' A renamed folder fails the existence check, so only its stored entries move.
                    If FileExistsForRoot(root, newPath) AndAlso
                       Not String.Equals(Path.GetExtension(oldPath), Path.GetExtension(newPath), StringComparison.OrdinalIgnoreCase) Then
                        Schedule(newPath, DebounceDelay)
                    End If
                End Function, "Umbenennen " & oldPath)
    End Sub

    ''' <summary>
    ''' Called on a watcher thread; the failed watcher is disposed and cleared so the next
    ''' maintenance pass sees Watcher as Nothing.
    ''' </summary>
    Private Sub OnWatcherError(rs As RootState, ex As Exception)
        _log.LogWarning("Ueberwachungsfehler {Root}: {Msg} - vollstaendiger Abgleich folgt", rs.Path, ex?.Message)
        rs.Watcher?.Dispose()
        rs.Watcher = Nothing
        rs.ScanRequested = True ' MaintenanceLoop starts the watcher and then rescans
    End Sub

    ''' <summary>
    ''' Fire-and-forget: the task is not tracked in _tasks; failures go to _lastError and the log,
    ''' except during shutdown, when the exception is left on the task.
    ''' </summary>
    Private Sub RunSafe(work As Func(Of Task), what As String)
        Task.Run(Async Function()
                     Try
                         Await work()
                     Catch ex As Exception When Not _cts.IsCancellationRequested
                         _lastError = what & ": " & ex.Message
                         _log.LogError(ex, "Fehler bei {What}", what)
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Never shortens an existing deadline: an event at t=1 s on a file due at t=2 s moves it to
    ''' t=3 s, while a retry due at t=30 s keeps that time when a change event asks for t=3 s.
    ''' </summary>
    Public Sub Schedule(fullPath As String, delay As TimeSpan) ' Watcher-Thread: Nur Dictionary-write
        Dim [until] = DateTime.UtcNow + delay
        _pending.AddOrUpdate(fullPath, [until], Function(k, old) If([until] > old, [until], old))
        MarkBatchStart()
    End Sub

    ''' <summary>
    ''' atomic enqueue (_queued prevents duplicate entries)
    ''' </summary>
    Private Sub Enqueue(fullPath As String)
        ' Only the caller that adds the flag writes to the channel; a worker clears the flag when
        ' it takes the path, so the file can be queued again while it is being indexed.
        If _queued.TryAdd(fullPath, 0) Then
            MarkBatchStart() ' starte fortschrittsstapel mit der ersten eingereihten datei
            _work.Writer.TryWrite(fullPath)
        End If
    End Sub

    Private Sub MarkBatchStart()
        ' Writes the start time only when no batch is running.
        Interlocked.CompareExchange(_batchStartedTicks, DateTime.UtcNow.Ticks, 0L)
    End Sub

    ''' <summary>
    ''' Any folder may be passed; ReconcileAsync maps it to its innermost root and ignores folders
    ''' outside all roots.
    ''' </summary>
    Public Sub RequestRescan(folder As String)
        _rescans.Writer.TryWrite(folder)
    End Sub


    ' ---- worker -------------------------------------------------------

    Private Function BuildStatus() As IndexerStatus
        ' Builds the snapshot that MaintenanceLoopAsync writes every three seconds; values are
        ' read without a common lock, so fields may come from slightly different moments.
        Dim q = QueueLength
        Dim active = Volatile.Read(_active)
        Dim scanFolder = _scanFolder
        If q = 0 AndAlso active = 0 AndAlso scanFolder Is Nothing Then
            Interlocked.Exchange(_progressDone, 0L) ' beim leeren schluss keinen anderen fortschritt anzeigen
            Interlocked.Exchange(_batchStartedTicks, 0L)
        End If

        Dim done = Interlocked.Read(_progressDone)
        Dim started = Interlocked.Read(_batchStartedTicks)
        ' Priority of the status text: cleanup progress, then a running reconcile, then indexing,
        ' then word backfill, then idle.
        Dim state = If(_cleanupText, ' ein spezieller Text kann die Statuszeile ersetzen
            If(_state.StartsWith("Abgleich"), _state,
             If(q + active > 0, "Indexiert",
              If(_wordProgress < 100, $"Wörterverzeichnis {_wordProgress} %",
               "Bereit"))))
        Dim s = New IndexerStatus With {
            .State = state,
            .QueueLength = q,
            .LastFile = _lastFile,
            .LastError = _lastError,
            .Version = _version,
            .ProgressDone = done
        }
        ' Example: 40 done, 10 queued and 2 active give a total of 52; with nothing queued or
        ' active the total is zero.
        s.ProgressTotal = If(q + active > 0, done + q + active, 0L)
        s.ActiveWorkers = active
        s.ScanFolder = scanFolder
        s.ScanFiles = Interlocked.Read(_scanFiles)
        ' A zero tick count means no batch and is reported as no start time.
        s.BatchStarted = If(started <> 0, New DateTime(started, DateTimeKind.Utc), CType(Nothing, DateTime?))
        s.Roots = _roots.Values.OrderBy(Function(r) r.Path, StringComparer.OrdinalIgnoreCase) _
          .Select(Function(r) New RootStatus With {
            .Path = r.Path,
            .IsNetwork = r.IsNetwork,
            .Reachable = r.Reachable,
            .Message = r.Message,
            .FileCount = r.FileCount,
            .LastScanUtc = r.LastFullScanUtc
          }).ToList()
        Return s
    End Function

    ''' <summary>
    ''' Cancels all loops, stops watchers and connections, then waits; cancellation surfaces as
    ''' OperationCanceledException from the delays and channel waits and is swallowed here.
    ''' </summary>
    Public Async Function StopAsync() As Task
        _cts?.Cancel()
        For Each rs In _roots.Values
            rs.Watcher?.Dispose()
        Next
        DisconnectAll()
        Try
            Await Task.WhenAll(_tasks)
        Catch ex As OperationCanceledException
        End Try
    End Function

    ' Verschiebt abgelaufene Eintraege aus _pending in die Arbeits-Schlange
    Private Async Function DebounceLoopAsync(ct As CancellationToken) As Task
        ' Polls every 500 ms; enumeration may see stale values while Schedule writes, so after
        ' TryRemove the removed value is checked again and put back when Schedule extended it
        ' meanwhile.
        Do While Not ct.IsCancellationRequested
            Await Task.Delay(500, ct)
            Dim nowUtc = DateTime.UtcNow
            For Each entry In _pending
                Dim due As DateTime
                If entry.Value <= nowUtc AndAlso _pending.TryRemove(entry.Key, due) Then
                    If due > nowUtc Then
                        ' TryAdd does not overwrite a value that Schedule may have written after
                        ' the removal.
                        _pending.TryAdd(entry.Key, due)
                    Else
                        Enqueue(entry.Key)
                    End If
                End If
            Next
        Loop
    End Function

    ''' <summary>
    ''' Several copies read the same channel in parallel; each path read from it is handled by
    ''' exactly one worker.
    ''' </summary>
    Private Async Function WorkerLoopAsync(ct As CancellationToken) As Task
        Do While Await _work.Reader.WaitToReadAsync(ct)
            Dim fullPath As String = Nothing
            Do While _work.Reader.TryRead(fullPath)
                Interlocked.Increment(_active)
                Dim queuedFlag As Byte
                ' Clearing the flag before processing lets an event that arrives during indexing
                ' queue the file again.
                _queued.TryRemove(fullPath, queuedFlag)
                Try
                    ' Paths whose root was removed or excluded since enqueueing are skipped;
                    ' Continue Do still runs the Finally, so they count as done.
                    If Not IsWatched(fullPath) Then Continue Do
                    _lastFile = fullPath
                    Await _indexer.ProcessAsync(fullPath, ct)
                    ' The config may change while a file is processed; a file indexed after its
                    ' folder left the watch set is deleted again.
                    If Not IsWatched(fullPath) Then
                        Await _repo.DeleteFileAsync(fullPath, ct)
                    End If
                    Dim retryCount As Integer
                    _retries.TryRemove(fullPath, retryCount)
                Catch ex As RetryLaterException
                    If _retries.AddOrUpdate(fullPath, 1, Function(k, v) v + 1) <= MaxRetries Then
                        Schedule(fullPath, RetryDelay)
                    Else
                        _log.LogWarning("Datei dauerhaft gesperrt, uebersprungen: {Path}", fullPath)
                        Dim retryCount As Integer
                        _retries.TryRemove(fullPath, retryCount)
                    End If
                Catch ex As OperationCanceledException When ct.IsCancellationRequested
                    Return
                Catch ex As Exception
                    _lastError = fullPath & ": " & ex.Message
                    _log.LogError(ex, "Indexierung fehlgeschlagen: {Path}", fullPath)
                Finally
                    Interlocked.Decrement(_active)
                    Interlocked.Increment(_progressDone)
                End Try
            Loop
        Loop
    End Function

    ''' <summary>
    ''' A single task, so reconciles never overlap and _state and _scanFolder describe one scan at a
    ''' time; a failing folder is logged and the loop continues with the next.
    ''' </summary>
    Private Async Function RescanLoopAsync(ct As CancellationToken) As Task
        Do While Await _rescans.Reader.WaitToReadAsync(ct)
            Dim folder As String = Nothing
            Do While _rescans.Reader.TryRead(folder)
                Try
                    Await ReconcileAsync(folder, ct)
                Catch ex As OperationCanceledException When ct.IsCancellationRequested
                    Return
                Catch ex As Exception
                    _lastError = "Abgleich " & folder & ": " & ex.Message
                    _log.LogError(ex, "Abgleich fehlgeschlagen: {Folder}", folder)
                End Try
            Loop
        Loop
    End Function

    ' Startet ausgefallene Watcher neu, plant regelmaessige Abgleiche und schreibt den Status
    Private Async Function MaintenanceLoopAsync(ct As CancellationToken) As Task
        Dim tick = 0
        Do While Not ct.IsCancellationRequested
            Try
                ' Every 20 ticks of three seconds, so once a minute starting with the first pass,
                ' lost watchers are restarted and rescans are due-checked; the status is written
                ' on every tick.
                If tick Mod 20 = 0 Then
                    For Each rs In _roots.Values
                        If rs.Watcher Is Nothing Then
                            TryStartWatcher(rs)
                            If rs.Watcher IsNot Nothing Then
                                rs.ScanRequested = True
                            End If
                        End If
                        ' Network roots are rescanned every NetworkRescanMinutes and local roots
                        ' every LocalRescanHours, each at least 1.
                        Dim interval = If(rs.IsNetwork,
                            TimeSpan.FromMinutes(Math.Max(1, _cfg.NetworkRescanMinutes)),
                            TimeSpan.FromHours(Math.Max(1, _cfg.LocalRescanHours)))
                        ' LastScan changes only after a completed reconcile of the root itself, so
                        ' an unreachable root is requested again on every pass once its interval
                        ' has passed.
                        If rs.ScanRequested OrElse DateTime.UtcNow - rs.LastScan > interval Then
                            rs.ScanRequested = False
                            RequestRescan(rs.Path)
                        End If
                    Next
                End If
                Await _repo.WriteStatusAsync(BuildStatus(), ct)
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Return
            Catch ex As Exception
                _log.LogWarning("Wartung: {Msg}", ex.Message)
            End Try
            tick += 1
            Await Task.Delay(3000, ct)
        Loop
    End Function

    ' Traegt das Woerterverzeichnis schrittweise nach
    Private Async Function BackfillWordsAsync(ct As CancellationToken) As Task
        ' Calls the repository backfill with an argument of 50 until it reports 100 %, then the
        ' task ends; the start and the end are logged once each, steps follow each other after 200
        ' ms, and a failure waits one minute.
        Dim running = False
        Do While Not ct.IsCancellationRequested
            Dim failure As Exception = Nothing
            Try
                Dim percent = Await _repo.BackfillWordsAsync(50, ct)
                If percent < 100 AndAlso Not running Then
                    _log.LogInformation("Woerterverzeichnis wird nachgetragen ({P} %)", percent)
                End If
                If percent >= 100 AndAlso running Then
                    _log.LogInformation("Woerterverzeichnis vollstaendig")
                End If
                running = percent < 100
                _wordProgress = percent
                If percent >= 100 Then Return
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Return
            Catch ex As Exception
                failure = ex
            End Try
            If failure IsNot Nothing Then
                _log.LogWarning("Woerterverzeichnis: {Msg}", failure.Message)
            End If
            Await Task.Delay(If(failure Is Nothing, TimeSpan.FromMilliseconds(200), TimeSpan.FromMinutes(1)), ct)
        Loop
    End Function

    ''' <summary>
    ''' Runs one pass at start and then one per signal; signals that arrive during a pass are
    ''' drained before the next one, so a burst of ApplyConfig calls yields at most one extra pass,
    ''' and after a failure it retries after one minute without waiting for a signal.
    ''' </summary>
    Private Async Function CleanupLoopAsync(ct As CancellationToken) As Task
        Do While Not ct.IsCancellationRequested
            Dim request As Boolean
            Do While _cleanups.Reader.TryRead(request)
            Loop
            Dim failure As Exception = Nothing
            Try
                Await CleanupAsync(ct)
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Return
            Catch ex As Exception
                failure = ex
            Finally
                ' Cleared in every case so the status line falls back to the normal state text.
                _cleanupText = Nothing
            End Try
            If failure Is Nothing Then
                Await _cleanups.Reader.WaitToReadAsync(ct)
            Else
                _lastError = "Bereinigung: " & failure.Message
                _log.LogError(failure, "Bereinigung fehlgeschlagen, neuer Versuch in 1 min")
                Await Task.Delay(TimeSpan.FromMinutes(1), ct)
            End If
        Loop
    End Function

    ' Entfernt Eintraege ausserhalb der ueberwachten Ordner und bereinigt das Woerterverzeichnis
    Private Async Function CleanupAsync(ct As CancellationToken) As Task
        Const prefix As String = "Entfernt Daten gelöschter Ordner:"
        ' A fallback config returns here before anything is deleted from the index.
        If _cfg.IsFallback Then Return
        Dim ids = Await _repo.GetIdsOutsideRootsAsync(_watchedRoots, _excludedPaths, ct)
        If ids.Count > 0 Then
            Dim lastFile = _lastFile
            ' Clears the last-file display when it points into a folder that is no longer watched.
            If lastFile IsNot Nothing AndAlso Not IsWatched(lastFile) Then
                _lastFile = Nothing
            End If
            Dim sw = Stopwatch.StartNew()
            ' With no roots left the whole index is cleared in one call instead of batch deletes.
            If _watchedRoots.Count = 0 Then
                Await _repo.ClearAsync(ct)
                _log.LogInformation("Kein Ordner mehr ueberwacht: Index geleert ({Count} Eintraege)", ids.Count)
            Else
                _log.LogInformation("{Count} Eintraege ausserhalb der ueberwachten oder in ausgenommenen Ordnern werden entfernt", ids.Count)
                Dim removed = 0
                ' Example: 250 ids give calls at offsets 0, 100 and 200 with 100, 100 and 50 ids,
                ' and the status shows 0, 100 and 200 of 250.
                For i = 0 To ids.Count - 1 Step CleanupBatch
                    _cleanupText = $"{prefix} {StatusFormatter.N(i)} von {StatusFormatter.N(ids.Count)} Dateien"
                    removed += Await _repo.DeleteOutsideAsync(ids.Skip(i).Take(CleanupBatch), _watchedRoots, _excludedPaths, ct)
                Next
                _log.LogInformation("{Count} Eintraege entfernt ({Ms} ms)", removed, sw.ElapsedMilliseconds)
                _cleanupText = prefix & " Speicher wird freigegeben"
                Await _repo.VacuumAsync(ct)
            End If
        End If

        ' Runs even when no file entries were removed, so word entries left from earlier deletions
        ' are still checked.
        Dim words = Await _repo.CountWordCheckAsync(ct)
        If words = 0 Then Return
        _log.LogInformation("{Count} Woerter entfernter Dateien werden geprueft", words)
        Dim checkedWords As Long = 0
        Do
            _cleanupText = $"{prefix} Wörter {StatusFormatter.N(checkedWords)} von {StatusFormatter.N(words)}"
            ' Stops when PurgeWordsAsync returns False and pauses 50 ms between batches; the shown
            ' counter advances by 100 per batch and is only an estimate.
            If Not Await _repo.PurgeWordsAsync(CleanupBatch, ct) Then Exit Do
            checkedWords += CleanupBatch
            Await Task.Delay(50, ct)
        Loop
        _log.LogInformation("Woerterverzeichnis bereinigt")
    End Function

    ' Gleicht einen Ordner mit dem Index ab: neue oder geaenderte Dateien einplanen, verschwundene entfernen
    Public Async Function ReconcileAsync(folder As String, ct As CancellationToken) As Task
        ' Chooses the longest root path that contains the folder, so with nested roots the
        ' innermost one is used.
        Dim root = _roots.Values.Where(Function(r) PathUtil.IsUnder(folder, r.Path)) _
            .OrderByDescending(Function(r) r.Path.Length).FirstOrDefault()
        If root Is Nothing Then Return
        Dim isRoot = String.Equals(folder, root.Path, StringComparison.OrdinalIgnoreCase)
        ' The logon result is ignored here; the probe or the existence check below decides whether
        ' the scan continues.
        EnsureNetworkAccess(root)
        ' The root itself is probed, which also refreshes its reachability; a subfolder only needs
        ' to exist.
        If isRoot Then
            If Not ProbeRoot(root) Then Return
        ElseIf Not Directory.Exists(folder) Then
            _log.LogWarning("Abgleich uebersprungen, Ordner nicht erreichbar: {Folder}", folder)
            Return
        End If

        _state = "Abgleich: " & folder
        Interlocked.Exchange(_scanFiles, 0L)
        _scanFolder = folder
        Dim sw = Stopwatch.StartNew()
        Try
            Dim known = Await _repo.GetStatesUnderAsync(folder, ct)
            ' Keys are compared ordinally, matching the ordinal prefix test against unreadable
            ' folders below.
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            Dim unreadable As New List(Of String)()
            Dim scheduled = 0
            ' Iterative depth-first walk with an explicit stack, so deep trees do not recurse.
            Dim dirs As New Stack(Of String)()
            dirs.Push(folder)
            While dirs.Count > 0
                ct.ThrowIfCancellationRequested()
                ' Checked for every folder taken from the stack, so a config change that removes
                ' the root stops a long scan; the Finally still resets the status.
                If Not IsWatched(folder) Then
                    _log.LogInformation("Abgleich abgebrochen, Ordner nicht mehr ueberwacht: {Folder}", folder)
                    Return
                End If
                Dim dir = dirs.Pop()
                Dim entries As FileSystemInfo()
                Try
                    entries = LoggedOnUser.RunAs(UserTokenFor(dir), Function() New DirectoryInfo(dir).GetFileSystemInfos())
                Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
                    ' Unreadable folders are stored as key prefixes so their known entries are not
                    ' deleted below merely because they could not be listed.
                    unreadable.Add(PathUtil.PrefixKey(dir))
                    _log.LogWarning("Ordner nicht lesbar: {Dir} ({Msg})", dir, ex.Message)
                    Continue While
                End Try
                For Each entry In entries
                    If (entry.Attributes And FileAttributes.Directory) <> 0 Then
                        ' Reparse points are not followed, and excluded folder names or locations
                        ' are pruned together with their whole subtree.
                        If (entry.Attributes And FileAttributes.ReparsePoint) = 0 AndAlso
                           Not _matcher.IsExcludedFolderName(entry.Name) AndAlso
                           Not _matcher.IsExcludedLocation(entry.FullName) Then
                            dirs.Push(entry.FullName)
                        End If
                    ElseIf Not _matcher.IsExcludedFileName(entry.Name) Then
                        Dim info = DirectCast(entry, FileInfo)
                        Dim key = PathUtil.Key(info.FullName)
                        If seen.Add(key) Then
                            Interlocked.Increment(_scanFiles)
                        End If
                        Dim stored As FileState = Nothing
                        ' A file is enqueued when unknown, when its size differs, or when its
                        ' write time differs after truncation to microseconds; scheduled counts
                        ' every call here, even when Enqueue finds the path already queued.
                        If Not known.TryGetValue(key, stored) OrElse stored.Size <> info.Length OrElse
                           stored.ModifiedUtc <> IndexRepository.TruncateToMicroseconds(info.LastWriteTimeUtc) Then
                            Enqueue(info.FullName)
                            scheduled += 1
                        End If
                    End If
                Next
            End While

            ' Example: known keys for x.txt and locked\y.txt, neither seen, with locked
            ' unreadable: only x.txt is deleted.
            Dim gone = known.Keys.Where(Function(k) Not seen.Contains(k) AndAlso
                Not unreadable.Any(Function(p) k.StartsWith(p, StringComparison.Ordinal))).ToList()
            Dim deleted = Await _repo.DeleteManyAsync(gone, ct)
            Dim current As RootState = Nothing
            ' Only a scan of the root itself updates LastScan, the full-scan time and the file
            ' count; the state is looked up again in case the root was removed or replaced during
            ' the scan.
            If _roots.TryGetValue(root.Path, current) AndAlso isRoot Then
                current.LastScan = DateTime.UtcNow
                current.LastFullScanUtc = current.LastScan
                current.FileCount = seen.Count
            End If
            _log.LogInformation("Abgleich {Folder}: {Seen} Dateien, {New} eingeplant, {Del} entfernt ({Ms} ms)",
                folder, seen.Count, scheduled, deleted, sw.ElapsedMilliseconds)
        Finally
            ' Runs on every exit, including the early return when the folder stops being watched.
            _state = "Bereit"
            _scanFolder = Nothing
        End Try
    End Function
End Class
