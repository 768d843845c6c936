Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports WelvoVio.Core
Imports WelvoVio.Licensing
Imports Microsoft.Extensions.Logging
Imports Wpf.Ui
Imports Wpf.Ui.Controls

''' <summary>
''' Macht den Update-Bereich zum Ereignis. GUI statt Meldung und Datei:
''' erst eine ruhige Infoseite, per Knopf Herunterladen mit Fortschrittsbalken,
''' dann der eine Klick zum Einspielen, der ganze Rest geht den Nutzer nichts an.
''' </summary>
''' <remarks>
''' - <c>SetupStarted</c> feuert kurz vor dem Neustart. Der Aufrufer reicht das
'''   durch und beendet die App, dieses Fenster tut es nicht selbst. So endet die
'''   App aus einer Aktion heraus statt aus einer Callback-Variable.
''' - Die Infoseite sagt ehrlich, was passiert: laden, UAC fragt nach, neu starten.
'''   Lizenz, Index und Einstellungen bleiben erhalten. Das nimmt dem Sprung die
'''   Überraschung und erklärt den einen lästigen Klick.
''' - Der Installer wird mit Admin-Rechten gestartet. Also hier noch vor dem Start
'''   deutlich auf Admin hinweisen, damit die UAC-Bestätigung nicht wie ein Überfall
'''   wirkt. Die bindende Hürde bleibt die UAC selbst: ohne Bestätigung passiert nichts.
''' </remarks>
Partial Public Class UpdateWindow
    Inherits FluentWindow

    Private ReadOnly _update As UpdateManifest
    Private ReadOnly _cts As New System.Threading.CancellationTokenSource()

    Public Event SetupStarted As EventHandler

    Public Sub New(update As UpdateManifest)
        _update = update
        InitializeComponent()
        Wpf.Ui.Appearance.SystemThemeWatcher.Watch(Me, WindowBackdropType.Mica, True)

        Headline.Text = $"WelvoVio {update.Version} ist verfügbar"
        ' Size is in bytes, e.g. 52428800 shows as "50 MB".
        Info.Text = $"Installiert ist {AppHost.CurrentVersion.ToString(3)}." &
                    vbLf & vbLf &
                    "So läuft die Aktualisierung ab:" & vbLf &
                    $"1. WelvoVio lädt das Update herunter ({update.Size / (1024 * 1024):0} MB) und prüft, ob es unverändert vom Hersteller stammt." & vbLf &
                    "2. Windows fragt nach Administratorrechten. Ohne diese Bestätigung wird nichts installiert." & vbLf &
                    "3. WelvoVio wird kurz beendet, aktualisiert und startet danach von selbst wieder." & vbLf &
                    "Ihre Einstellungen, die Lizenz und der Suchindex bleiben erhalten."
        Notes.Text = update.Notes
        NotesPanel.Visibility = If(String.IsNullOrWhiteSpace(update.Notes), Visibility.Collapsed, Visibility.Visible)

        AddHandler LaterButton.Click, Sub() Close()
        AddHandler InstallButton.Click, Async Sub() Await InstallAsync()
        AddHandler Closed, Sub() _cts.Cancel()
    End Sub

    Private Async Function InstallAsync() As Task
        ' Disabled against a second parallel download; re-enabled only on the error path.
        InstallButton.IsEnabled = False
        ErrorText.Visibility = Visibility.Collapsed
        Progress.Visibility = Visibility.Visible
        Dim [error] As String = Nothing

        Try
            ' Unter %TEMP% mag der neu gestartete Installer mucken, der Updates-Ordner ist stabil
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WelvoVio", "Updates")
            ' Progress(Of T) posts back to the UI thread it was created on, so the bar can be set
            ' directly.
            Dim progressReporter = New Progress(Of Double)(Sub(v) Me.Progress.Value = v)
            Using setup = Await New Updater(AppHost.License, AppHost.CurrentVersion).DownloadAsync(_update, folder, progressReporter, _cts.Token)
                ' Process.Start with runas waits while the UAC prompt is open, so it runs off the
                ' UI thread to keep the window responsive.
                Dim proc = Await Task.Run(Function() Process.Start(New ProcessStartInfo(setup.Name) With {.UseShellExecute = True, .Verb = "runas", .Arguments = "/SILENT /SUPPRESSMSGBOXES /NORESTART /FPUPDATE=1"}))
                proc?.Dispose()
            End Using

            ' Raised only after the installer has started; the caller ends the app, this window
            ' does not.
            RaiseEvent SetupStarted(Me, EventArgs.Empty)
            Return
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            [error] = "Die Installation wurde abgebrochen."
        Catch ex As OperationCanceledException
            ' The only cancel source here is the Closed handler, so the window is already gone and
            ' the UI is not restored.
            Return
        Catch ex As Exception When TypeOf ex Is PortalException OrElse TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Win32Exception
            [error] = ex.Message
            AppHost.Log.LogWarning("Update: {Msg}", ex.Message)
        End Try

        ' Reached only from the two error branches, so the error text is always set here.
        Progress.Visibility = Visibility.Collapsed
        InstallButton.IsEnabled = True
        ErrorText.Text = [error]
        ErrorText.Visibility = Visibility.Visible
    End Function
End Class
