' Keeps one tray-resident instance per user session and home directory. A named mutex detects an
' instance that is already running, and a second launch then sends "popup" or "search:<query>"
' over a named pipe and exits. The first instance runs a background pipe listener that passes
' received messages to the dispatcher. It wires tray, hotkey and popup events to Show methods that
' reuse a window kept in a field, and at startup it checks the license, may open the folder wizard
' or settings, and schedules update checks. ExitApplication closes the windows and disposes the
' tray, hotkey and status monitor before shutting down.
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports System.Windows
Imports WelvoVio.Core
Imports WelvoVio.Licensing
Imports Microsoft.Extensions.Logging

Partial Public Class Application
    Inherits System.Windows.Application

    ' Ein eigenes Verzeichnis (WELVOVIO_HOME) trennt parallele Instanzen (eigener Mutex,
    ' eigene Pipe).
    Private Shared ReadOnly InstanceSuffix As String =
        If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("WELVOVIO_HOME")), "",
           "." & KeyCert.ComputeKid(System.Text.Encoding.UTF8.GetBytes(AppPaths.HomeDirectory.ToLowerInvariant())))
    ''' <summary>
    ''' The "Local\" prefix scopes the mutex to the current session, and the suffix gives each
    ''' WELVOVIO_HOME directory its own instance.
    ''' </summary>
    Private Shared ReadOnly MutexName As String = "Local\WelvoVio.App" & InstanceSuffix
    ''' <summary>
    ''' The pipe name adds the user name and the same suffix as the mutex. Client and server both
    ''' build it from these values, so a second launch reaches only the instance of its own user and
    ''' home directory.
    ''' </summary>
    Private Shared ReadOnly PipeName As String = "WelvoVio.App." & Environment.UserName & InstanceSuffix

    ''' <summary>
    ''' The mutex is created already owned. It is held for the whole process lifetime and disposed
    ''' in OnExit.
    ''' </summary>
    Private _mutex As Mutex
    Private _tray As TrayIcon
    Private _hotkey As HotkeyManager
    Private _popup As SearchPopup
    Private _results As ResultsWindow
    Private _settings As SettingsWindow
    Private _license As LicenseWindow
    Private _update As UpdateWindow
    Private _updateTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Set while a check is running, so a timer tick and a tray request cannot run two update
    ''' checks at once.
    ''' </summary>
    Private _updateBusy As Boolean
    ''' <summary>
    ''' The click action of the balloon last shown through ShowBalloon. A click consumes it once.
    ''' </summary>
    Private _balloonAction As System.Action
    Private _wizard As FolderWizard

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)

        Dim searchQuery As String = Nothing
        ' Only "/search" followed by at least one word counts as a search. For example, the
        ' arguments "/search", "tax" and "2020" become the query "tax 2020". A bare "/search"
        ' starts the app normally.
        If e.Args.Length >= 2 AndAlso e.Args(0).Equals("/search", StringComparison.OrdinalIgnoreCase) Then
            searchQuery = String.Join(" ", e.Args.Skip(1))
        End If

        Dim createdNew As Boolean
        ' createdNew is False when another process already has a mutex with this name.
        _mutex = New Mutex(True, MutexName, createdNew)
        If Not createdNew Then
            ' Forwards the request and exits before any initialization, so the second process
            ' creates no tray icon or hotkey.
            SendToRunningInstance(If(searchQuery Is Nothing, "popup", $"search:{searchQuery}"))
            Shutdown()
            Return
        End If

        ' A background thread does not keep the process alive once the dispatcher shuts down.
        Dim pipeThread As New Thread(AddressOf PipeServerLoop) With {
            .IsBackground = True
        }
        pipeThread.Start()

        AddHandler DispatcherUnhandledException, AddressOf OnUnhandledException
        Wpf.Ui.Appearance.ApplicationThemeManager.ApplySystemTheme()

        ' Must run before the tray and hotkey setup, because the code below reads AppHost.Config,
        ' License and Log.
        AppHost.Initialize()

        _tray = New TrayIcon()
        AddHandler _tray.SearchRequested, Sub() ShowSearchPopup()
        AddHandler _tray.ResultsRequested, Sub() ShowResults(Nothing)
        AddHandler _tray.SettingsRequested, Sub() ShowSettings()
        AddHandler _tray.WizardRequested, Sub() ShowFolderWizard()
        AddHandler _tray.ExitRequested, Sub() ExitApplication()
        AddHandler _tray.LicenseRequested, Sub() ShowLicense()
        AddHandler _tray.UpdateRequested, Async Sub() Await CheckUpdateAsync(manual:=True)
        ' The action is read and cleared before it is invoked. A second click then does nothing,
        ' and an action that shows a new balloon does not have its own action wiped.
        AddHandler _tray.BalloonClicked, Sub()
                                             Dim action = _balloonAction
                                             _balloonAction = Nothing
                                             action?.Invoke()
                                         End Sub

        _hotkey = New HotkeyManager()
        AddHandler _hotkey.Pressed, Sub() ShowSearchPopup()
        RegisterHotkey()

        ' Eine geänderte Tastenkombination greift sofort.
        AddHandler AppHost.ConfigChanged, Sub() Dispatcher.BeginInvoke(Sub() RegisterHotkey())

        ' Status alle zwei Sekunden erfragen für den Tray-Text.
        AppHost.Status = New StatusMonitor(TimeSpan.FromSeconds(2))
        AddHandler AppHost.Status.Updated, Sub(s, st) UpdateTrayTooltip(st)
        AppHost.Status.Start()

        If Not AppHost.DatabaseAvailable Then
            _tray.ShowBalloon("WelvoVio",
                              "Die Datenbank ist nicht erreichbar. Bitte Einstellungen bzw. Dienst prüfen.",
                              Forms.ToolTipIcon.Warning)
        End If

        ' This may set _license, and the folder-wizard decision below depends on that.
        CheckLicenseAtStart()

        ' Ist das Lizenzfenster offen, folgt der Ordner-Assistent erst nach dessen Schließen.
        If AppHost.Config.WatchedFolders.Count = 0 Then
            If Not AppHost.Config.FolderWizardShown Then
                If _license IsNot Nothing Then
                    ' _license has its own Closed handler that sets it to Nothing. BeginInvoke
                    ' defers the wizard until that close has finished.
                    AddHandler _license.Closed, Sub() Dispatcher.BeginInvoke(Sub() ShowFolderWizard())
                Else
                    ShowFolderWizard()
                End If
            ElseIf AppHost.DatabaseAvailable Then
                _tray.ShowBalloon("WelvoVio",
                                  "Noch keine Ordner ausgewählt. Bitte in den Einstellungen Ordner hinzufügen.",
                                  Forms.ToolTipIcon.Info)
                ShowSettings()
            End If
        End If

        ' The first tick comes one minute after startup.
        StartUpdateTimer()

        ' Runs last, so the results window opens after any license, wizard or settings windows.
        If searchQuery IsNot Nothing Then ShowResults(searchQuery)
    End Sub

    ''' <summary>
    ''' Creates the window only if none is open, so repeated requests just bring the existing one to
    ''' the front.
    ''' </summary>
    Public Sub ShowLicense()
        If _license Is Nothing Then
            _license = New LicenseWindow()
            AddHandler _license.Closed, Sub() _license = Nothing
            _license.Show()
        End If
        _license.Activate()
    End Sub

    Private Sub ShowBalloon(text As String, icon As Forms.ToolTipIcon, action As System.Action)
        _balloonAction = action
        _tray.ShowBalloon("WelvoVio", text, icon)
    End Sub

    ' Ablauf und Lizenzfehler erscheinen als Balloon mit Klick auf die Lizenzdaten;
    ' andere Zustände außer einer gültigen Lizenz öffnen das Fenster direkt.
    Private Sub CheckLicenseAtStart()
        ' Expired, Invalid and WrongDevice only show a warning balloon. Valid does nothing. Every
        ' other state opens the license window at once.
        Dim status = AppHost.License.Evaluate()
        Select Case status.State
            Case LicenseState.Expired, LicenseState.Invalid, LicenseState.WrongDevice
                ShowBalloon(LicenseGuard.Describe(status) & ".", Forms.ToolTipIcon.Warning,
                            Sub() ShowLicense())
            Case LicenseState.Valid
            Case Else
                ShowLicense()
        End Select
    End Sub

    Private Sub StartUpdateTimer()
        _updateTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMinutes(1)
        }
        AddHandler _updateTimer.Tick, Async Sub()
                                          ' The first tick comes after one minute, and every tick
                                          ' then sets a 24-hour interval, even when no check runs.
                                          ' A check runs only if updates are enabled in the config
                                          ' and the loaded license data has a PrivacyAt value.
                                          _updateTimer.Interval = TimeSpan.FromHours(24)
                                          If AppHost.Config.CheckForUpdates AndAlso
                                             AppHost.License.Load().PrivacyAt IsNot Nothing Then
                                              Await CheckUpdateAsync(manual:=False)
                                          End If
                                      End Sub
        _updateTimer.Start()
    End Sub

    Private Async Function CheckUpdateAsync(manual As Boolean) As Task
        ' An overlapping request returns at once without any balloon, even when it is manual.
        If _updateBusy Then Return
        _updateBusy = True
        Dim found As UpdateManifest = Nothing
        Dim errorMessage As String = Nothing
        Try
            found = Await New Updater(AppHost.License, AppHost.CurrentVersion).CheckAsync()
        Catch ex As Exception When TypeOf ex Is PortalException OrElse TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' Only these exception types become a message. Any other exception leaves the task and
            ' goes on to the caller.
            errorMessage = ex.Message
            AppHost.Log.LogWarning("Update-Suche: {Msg}", ex.Message)
        Finally
            _updateBusy = False
        End Try

        ' A successful check replaces the stored update, even with Nothing. A failed check leaves
        ' the stored update unchanged, so a network error does not hide an update that was found
        ' earlier.
        If found IsNot Nothing OrElse errorMessage Is Nothing Then
            AppHost.SetAvailableUpdate(found)
        End If

        If found IsNot Nothing Then
            If manual Then
                ShowUpdate(found)
            Else
                ShowBalloon($"WelvoVio {found.Version} ist verfügbar. Zum Installieren hier klicken.",
                            Forms.ToolTipIcon.Info, Sub() ShowUpdate(found))
            End If
        ElseIf manual Then
            ' A manual check with no update shows the error with a warning icon. If there was no
            ' error, it shows the current version as three parts, for example 1.4.2. Passing
            ' Nothing clears any pending balloon action.
            ShowBalloon(If(errorMessage, $"WelvoVio {AppHost.CurrentVersion.ToString(3)} ist aktuell."),
                        If(errorMessage Is Nothing, Forms.ToolTipIcon.Info, Forms.ToolTipIcon.Warning), Nothing)
        End If
    End Function

    Public Sub ShowUpdate(found As UpdateManifest)
        If _update Is Nothing Then
            _update = New UpdateWindow(found)
            AddHandler _update.Closed, Sub() _update = Nothing
            ' Once the installer has started, the whole application exits.
            AddHandler _update.SetupStarted, Sub() ExitApplication()
            _update.Show()
        End If
        _update.Activate()
    End Sub

    ''' <summary>
    ''' Waits up to 3000 ms for the running instance. Every failure is swallowed, so the second
    ''' process still shuts down without an error.
    ''' </summary>
    Private Shared Sub SendToRunningInstance(message As String)
        Try
            Using pipe As New NamedPipeClientStream(".", PipeName, PipeDirection.Out)
                pipe.Connect(3000)
                Using writer As New StreamWriter(pipe, System.Text.Encoding.UTF8)
                    writer.WriteLine(message)
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Sub PipeServerLoop()
        While True
            Try
                ' Allows one server instance. Each pass of the loop creates a new server, serves
                ' exactly one client and reads only its first line.
                Using pipe As New NamedPipeServerStream(PipeName, PipeDirection.In, 1)
                    pipe.WaitForConnection()
                    Using reader As New StreamReader(pipe, System.Text.Encoding.UTF8)
                        Dim message = reader.ReadLine()
                        ' Continue While leaves both Using blocks, so the pipe is disposed before
                        ' the next wait.
                        If message Is Nothing Then Continue While
                        If message.StartsWith("search:") Then
                            ' Seven is the length of "search:". For example, "search:tax 2020"
                            ' gives "tax 2020". Any other message opens the popup.
                            Dim query = message.Substring(7)
                            ' This loop runs on the background thread, so window work has to be
                            ' passed to the UI dispatcher.
                            Dispatcher.BeginInvoke(Sub() ShowResults(query))
                        Else
                            Dispatcher.BeginInvoke(Sub() ShowSearchPopup())
                        End If
                    End Using
                End Using
            Catch ex As Exception
                AppHost.Log.LogWarning("Pipe: {Msg}", ex.Message)
                ' A short pause keeps repeated pipe errors from becoming a tight loop of log
                ' entries.
                Thread.Sleep(500)
            End Try
        End While
    End Sub

    Private Sub RegisterHotkey()
        Dim warning As String = Nothing
        ' Register returns its reason through warning. This method runs at startup and again on
        ' every ConfigChanged.
        If Not _hotkey.Register(AppHost.Config.Hotkey, warning) Then
            _tray.ShowBalloon("WelvoVio",
                             $"Tastenkombination '{AppHost.Config.Hotkey}' konnte nicht registriert werden: {warning}",
                             Forms.ToolTipIcon.Warning)
        End If
        ' The tooltip shows the hotkey text, so it is refreshed here. At the first call from
        ' OnStartup, AppHost.Status is still Nothing, and the ?. operator passes Nothing through.
        UpdateTrayTooltip(AppHost.Status?.Current)
    End Sub

    ' Hält Tooltip und Kontextmenü-Zeile immer auf dem aktuellen Stand.
    Private Sub UpdateTrayTooltip(st As IndexerStatus)
        Dim hotkeyText = HotkeyManager.ToDisplayText(AppHost.Config.Hotkey)
        ' When no status has arrived but the monitor has recorded an error, the error text is
        ' added on a new tooltip line.
        If st Is Nothing AndAlso AppHost.Status?.LastError IsNot Nothing Then
            _tray?.SetTooltip(StatusFormatter.TrayText(Nothing, hotkeyText, DateTime.Now) &
                              vbLf & AppHost.Status.LastError)
        Else
            _tray?.SetTooltip(StatusFormatter.TrayText(st, hotkeyText, DateTime.Now))
        End If
    End Sub

    Public Sub ShowSearchPopup()
        If _popup Is Nothing Then
            _popup = New SearchPopup()
            ' _popup is never reset, so this single popup and its handlers are reused for the
            ' lifetime of the application.
            AddHandler _popup.SearchSubmitted, Sub(s, query) ShowResults(query)
            AddHandler _popup.SettingsRequested, Sub() ShowSettings()
            AddHandler _popup.UpdateRequested, Sub()
                                                   If AppHost.AvailableUpdate IsNot Nothing Then
                                                       ShowUpdate(AppHost.AvailableUpdate)
                                                   End If
                                               End Sub
        End If
        _popup.ShowCentered()
    End Sub

    Public Sub ShowResults(query As String)
        If _results Is Nothing Then
            _results = New ResultsWindow()
            AddHandler _results.Closed, Sub() _results = Nothing
        End If
        _results.ShowAndActivate()
        ' Nothing only shows the window; a query also starts a search in it.
        If query IsNot Nothing Then _results.RunSearch(query)
    End Sub

    Public Function ShowFolderWizard(Optional owner As Window = Nothing) As FolderWizard
        If _wizard Is Nothing Then
            _wizard = New FolderWizard()
            ' The owner is set only when the wizard is created. An existing wizard keeps its first
            ' owner.
            If owner IsNot Nothing Then _wizard.Owner = owner
            AddHandler _wizard.Closed, Sub() _wizard = Nothing
            _wizard.Show()
        End If
        _wizard.Activate()
        Return _wizard
    End Function

    Public Sub ShowSettings()
        If _settings Is Nothing Then
            _settings = New SettingsWindow()
            AddHandler _settings.Closed, Sub() _settings = Nothing
            _settings.Show()
        End If
        _settings.Activate()
    End Sub

    ''' <summary>
    ''' Closes the windows first, then stops the timer and disposes the hotkey, status monitor and
    ''' tray, and then shuts down AppHost. Shutdown then leads to OnExit.
    ''' </summary>
    Private Sub ExitApplication()
        _results?.Close()
        _settings?.Close()
        _wizard?.Close()
        _license?.Close()
        _update?.Close()
        _updateTimer?.Stop()
        _hotkey?.Dispose()
        AppHost.Status?.Dispose()
        _tray?.Dispose()
        AppHost.Shutdown()
        Shutdown()
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        AppHost.Log.LogError(e.Exception, "Unbehandelter Fehler")
        System.Windows.MessageBox.Show("Ein unerwarteter Fehler ist aufgetreten:" & vbCrLf & e.Exception.Message,
                       "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Error)
        ' Marking the exception as handled keeps the tray application running after the message
        ' box.
        e.Handled = True
    End Sub

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        _tray?.Dispose()
        ' Closing the mutex handle lets a later launch create the mutex again and become the
        ' primary instance.
        _mutex?.Dispose()
        MyBase.OnExit(e)
    End Sub

End Class
