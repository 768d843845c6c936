' Builds a step-by-step window in which the user picks folders and network shares to be searched
' and, when needed, sets how to log on to their servers. Tiles come from known user folders,
' mapped network drives and a folder picker, and each local tile counts its files in the
' background. Every navigation recomputes the step list from the current selection, so the network
' step only appears while a chosen share has no stored login. All changes go into a JSON copy of
' the configuration, which is saved once on the summary step. Opening the wizard already persists
' that it has been shown.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports Microsoft.Extensions.Logging

''' <summary>Der Ordner-Assistent: Willkommen ->
''' Ordner -> Netzlaufwerk -> Überprüfen -> Fertig. Schreibt am Ende
''' gebündelt in die Konfiguration.</summary>
Partial Public Class FolderWizard
    Inherits Wpf.Ui.Controls.FluentWindow

    ''' <summary>
    ''' ItemsSource is bound before LoadTiles, so tiles appear as AddTile inserts them. The hotkey
    ''' text feeds both the welcome and the done hint.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Wpf.Ui.Appearance.SystemThemeWatcher.Watch(Me, Wpf.Ui.Controls.WindowBackdropType.Mica, True)
        Dim hk = HotkeyManager.ToDisplayText(AppHost.Config.Hotkey)
        HotkeyHint.Text = $"Tasten {hk} drücken und lostippen."
        DoneHint.Text =
            $"Drücken Sie gleichzeitig die Tasten {hk} – oder klicken Sie " &
            "unten rechts neben der Uhr auf das WelvoVio-Symbol. Dann einfach " &
            "ein paar Wörter eintippen und Enter drücken."
        TileList.ItemsSource = _tiles
        LoadTiles()
        AddHandler NextButton.Click, Sub() GoNext()
        AddHandler BackButton.Click, Sub() GoBack()
        AddHandler CancelButton.Click, Sub() Close()
        AddHandler OtherFolderButton.Click, Sub() PickOtherFolder()
        ' The two radio buttons only switch the visibility of the user/password fields; GoNext and
        ' Save read their state later.
        AddHandler UsePassword.Checked, Sub() PasswordFields.Visibility = Visibility.Visible
        AddHandler UseWindowsLogin.Checked, Sub() PasswordFields.Visibility = Visibility.Collapsed
        ' The wizard closes first, then the host application opens its search popup.
        AddHandler SearchNowButton.Click, Sub()
                                            Close()
                                            CType(System.Windows.Application.Current, Application).ShowSearchPopup()
                                        End Sub
        ' Stops every background file count still running for this window's tiles.
        AddHandler Closed, Sub() _cts.Cancel()
        ' Runs before any step is shown, so the wizard counts as shown even if the user cancels at
        ' once.
        MarkShown()
        ShowStep(WizardStep.Welcome)
    End Sub

    ''' <summary>
    ''' Returns an HRESULT (0 means success) and hands back a shell-allocated Unicode string pointer
    ''' in path.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetKnownFolderPath", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetKnownFolderPath(<MarshalAs(UnmanagedType.LPStruct)> id As Guid, flags As UInteger, token As IntPtr, ByRef path As IntPtr) As Integer
    End Function

    ''' <summary>Der Downloads-Ordner des Benutzers (FOLDERID_Downloads); Nothing, wenn die Shell
    ''' ihn nicht liefert.</summary>
    Private Shared Function DownloadsFolder() As String
        Dim path As IntPtr
        Try
            ' On a non-zero result the method yields Nothing, and LoadTiles then skips the
            ' Downloads tile.
            Return If(SHGetKnownFolderPath(New Guid("374DE290-123F-4565-9164-39C4925E467B"), 0, IntPtr.Zero, path) = 0,
                      Marshal.PtrToStringUni(path), Nothing)
        Finally
            ' The shell allocates the string even on failure; freeing IntPtr.Zero does nothing.
            Marshal.FreeCoTaskMem(path)
        End Try
    End Function

    ''' <summary>
    ''' The enum order is not used for navigation; Steps builds the actual sequence.
    ''' </summary>
    Private Enum WizardStep
        Welcome
        Folders
        Network
        Summary
        Done
    End Enum

    ''' <summary>Eine wählbare Ordner-Kachel. Eigene Klasse, damit der
    ''' Auswahl-Zustand und der Zähl-Text binding-getrieben sind.</summary>
    Public Class WizardFolder
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Only Info and IsSelected raise change notifications, so the other properties must be set
        ''' before the tile is added to the bound collection.
        ''' </summary>
        Public Property Title As String
        Public Property Path As String
        Public Property Icon As Wpf.Ui.Controls.SymbolRegular
        Public Property IsNetwork As Boolean
        ''' <summary>Laufende Überwachung deckt den Ordner schon ab -> nicht
        ''' wählbar (wird sonst doppelt erfasst).</summary>
        Public Property CanToggle As Boolean = True

        Private _info As String
        Public Property Info As String
            Get
                Return _info
            End Get
            Set(value As String)
                ' Raises the notification so the tile text updates when a background count
                ' finishes.
                _info = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Info)))
            End Set
        End Property

        Private _selected As Boolean
        Public Property IsSelected As Boolean
            Get
                Return _selected
            End Get
            Set(value As Boolean)
                ' Raising here lets PickOtherFolder tick an existing tile and have the view
                ' follow.
                _selected = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(IsSelected)))
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
            Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' File count cap: counting stops at CountLimit + 1, which is then shown as "more than" the
    ''' limit.
    ''' </summary>
    Private Const CountLimit As Integer = 50000

    ''' <summary>Die Ordner-Kacheln der Seite »Ordner«.</summary>
    Private ReadOnly _tiles As New ObservableCollection(Of WizardFolder)
    ''' <summary>
    ''' Shared by all counts started from this window and cancelled when it closes.
    ''' </summary>
    Private ReadOnly _cts As New CancellationTokenSource
    ''' <summary>
    ''' Current step; GoNext and GoBack look up its position in the freshly computed Steps list.
    ''' </summary>
    Private _step As WizardStep = WizardStep.Welcome

    ''' <summary>Was der Assistent am Ende übernommen hat (Wurzeln, Logins) –
    ''' für die Statuszeile des Hosts.</summary>
    Public ReadOnly Property AddedFolders As New List(Of String)
    ''' <summary>
    ''' Filled by Save and cleared again if saving fails, so the host only sees what was persisted.
    ''' </summary>
    Public ReadOnly Property AddedCredentials As New List(Of WelvoVio.Core.ServerCredential)

    Public Event Completed As EventHandler

    ''' <summary>
    ''' Builds the start tiles: five user folders, then one per mapped network drive. All are added
    ''' unselected.
    ''' </summary>
    Private Sub LoadTiles()
        Dim list As New List(Of WizardFolder) From {
            New WizardFolder With {.Title = "Dokumente", .Icon = Wpf.Ui.Controls.SymbolRegular.Document24,
                .Path = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)},
            New WizardFolder With {.Title = "Desktop", .Icon = Wpf.Ui.Controls.SymbolRegular.Desktop24,
                .Path = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)},
            New WizardFolder With {.Title = "Downloads", .Icon = Wpf.Ui.Controls.SymbolRegular.ArrowDownload24,
                .Path = DownloadsFolder()},
            New WizardFolder With {.Title = "Bilder", .Icon = Wpf.Ui.Controls.SymbolRegular.Image24,
                .Path = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)},
            New WizardFolder With {.Title = "Videos", .Icon = Wpf.Ui.Controls.SymbolRegular.Video24,
                .Path = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)}
        }
        ' A drive that throws while being read is logged at debug level and skipped; the other
        ' drives continue.
        For Each d In System.IO.DriveInfo.GetDrives()
            Try
                If d.DriveType <> System.IO.DriveType.Network Then Continue For
                Dim name = d.Name.TrimEnd("\"c)
                ' The drive letter is turned into a UNC path so the tile matches the form
                ' PickOtherFolder produces for the same share.
                Dim unc = Core.PathUtil.ToUncPath(name & "\")
                ' Only a drive that resolves to a "\\" path becomes a tile.
                If unc.StartsWith("\\") Then
                    list.Add(New WizardFolder With {.Title = "Netzlaufwerk " & name,
                        .Icon = Wpf.Ui.Controls.SymbolRegular.Server24,
                        .Path = unc, .IsNetwork = True})
                End If
            Catch ex As Exception
                AppHost.Log.LogDebug("Laufwerk {Drive}: {Msg}", d.Name, ex.Message)
            End Try
        Next
        For Each f In list
            ' Skips folders the system did not report, e.g. Nothing from DownloadsFolder.
            If String.IsNullOrEmpty(f.Path) Then Continue For
            ' Local folders must exist; network tiles are not checked here.
            If Not f.IsNetwork AndAlso Not System.IO.Directory.Exists(f.Path) Then Continue For
            f.Path = Core.PathUtil.Normalize(f.Path)
            ' Duplicates are compared after Normalize and case-insensitively, so two sources
            ' yielding the same folder produce a single tile.
            If _tiles.Any(Function(t) String.Equals(t.Path, f.Path, StringComparison.OrdinalIgnoreCase)) Then Continue For
            AddTile(f, False)
        Next
    End Sub

    ''' <summary>Fügt eine Kachel hinzu und zählt im Hintergrund.</summary>
    Private Sub AddTile(tile As WizardFolder, selected As Boolean)
        ' A folder already covered by an active root is shown ticked but locked, and Chosen
        ' ignores it, so it is never written again.
        If AppHost.Config.ActiveRoots().FirstOrDefault(Function(r) Core.PathUtil.IsUnder(tile.Path, r)) IsNot Nothing Then
            tile.CanToggle = False
            tile.IsSelected = True
            tile.Info = "wird bereits durchsucht"
        Else
            tile.IsSelected = selected
            ' Network tiles show their path and are not counted; local tiles start with a
            ' placeholder that CountFilesAsync replaces.
            tile.Info = If(tile.IsNetwork, tile.Path, "wird gezählt …")
            If Not tile.IsNetwork Then CountFilesAsync(tile)
        End If
        ' Added last, after CanToggle and the initial state are set, because CanToggle raises no
        ' change notification.
        _tiles.Add(tile)
    End Sub

    ''' <summary>
    ''' Lets the user add any number of folders; each selection becomes a ticked tile or ticks the
    ''' matching one.
    ''' </summary>
    Private Sub PickOtherFolder()
        Dim dlg As New Microsoft.Win32.OpenFolderDialog With {
            .Title = "Ordner auswählen, den WelvoVio durchsuchen soll",
            .Multiselect = True
        }
        If dlg.ShowDialog(Me) <> True Then Return
        For Each sel In dlg.FolderNames
            Dim p As String
            Try
                ' Normalize, UNC conversion and Normalize again give the same form LoadTiles uses,
                ' so a folder on a mapped drive matches the existing drive tile; a selection that
                ' fails conversion is skipped.
                p = Core.PathUtil.Normalize(Core.PathUtil.ToUncPath(Core.PathUtil.Normalize(sel)))
            Catch ex As Exception
                Continue For
            End Try
            Dim existing = _tiles.FirstOrDefault(Function(t) String.Equals(t.Path, p, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                ' Locked tiles stay as they are.
                If existing.CanToggle Then existing.IsSelected = True
            Else
                Dim isNet = p.StartsWith("\\")
                ' For a root such as "D:\" GetFileName returns an empty string, so the full path
                ' becomes the title.
                Dim fileName = System.IO.Path.GetFileName(p)
                AddTile(New WizardFolder With {
                    .Title = If(String.IsNullOrEmpty(fileName), p, fileName),
                    .Path = p, .IsNetwork = isNet,
                    .Icon = If(isNet, Wpf.Ui.Controls.SymbolRegular.Server24,
                               Wpf.Ui.Controls.SymbolRegular.Folder24)
                }, selected:=True)
            End If
        Next
    End Sub

    ''' <summary>Die für die Aufnahme gewählten Ordner, ohne untergeordnete
    ''' Doppelte (so wie die Erfassung sie versteht).</summary>
    Private Function Chosen() As List(Of WizardFolder)
        ' Only unlocked, ticked tiles count as chosen.
        Dim picked = _tiles.Where(Function(t) t.CanToggle AndAlso t.IsSelected).ToList()
        ' Drops a tile that IsUnder reports as lying below another picked tile with a different
        ' path, so a parent and its subfolder are saved once as the parent.
        Return picked.Where(Function(t) Not picked.Any(Function(o) o IsNot t AndAlso
             Not String.Equals(o.Path, t.Path, StringComparison.OrdinalIgnoreCase) AndAlso
             Core.PathUtil.IsUnder(t.Path, o.Path))).ToList()
    End Function

    Private Function ServersWithoutLogin() As List(Of String)
        ' Lists the distinct server names (case-insensitive) of chosen shares that have no stored
        ' credential; shares whose server name cannot be determined are left out.
        Return Chosen().Where(Function(t) t.IsNetwork AndAlso AppHost.Config.FindCredential(t.Path) Is Nothing) _
                       .Select(Function(t) Core.NetworkShare.ServerName(t.Path)) _
                       .Where(Function(s) s IsNot Nothing).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Recomputed on each call, so ticking or unticking a share changes whether the network step
    ''' exists. Example: no share chosen gives Welcome, Folders, Summary, Done.
    ''' </summary>
    Private Function Steps() As List(Of WizardStep)
        Dim list As New List(Of WizardStep) From {WizardStep.Welcome, WizardStep.Folders}
        If ServersWithoutLogin().Count > 0 Then list.Add(WizardStep.Network)
        list.Add(WizardStep.Summary)
        list.Add(WizardStep.Done)
        Return list
    End Function

    Private Shared Function StepTitle(s As WizardStep) As String
        Select Case s
            Case WizardStep.Welcome : Return "Willkommen"
            Case WizardStep.Folders : Return "Ordner auswählen"
            Case WizardStep.Network : Return "Netzlaufwerk"
            Case WizardStep.Summary : Return "Überprüfen"
            Case Else : Return "Fertig"
        End Select
    End Function

    ''' <summary>
    ''' Shows one step panel and rebuilds the progress list and buttons for it.
    ''' </summary>
    Private Sub ShowStep(s As WizardStep)
        _step = s
        StepWelcome.Visibility = If(s = WizardStep.Welcome, Visibility.Visible, Visibility.Collapsed)
        StepFolders.Visibility = If(s = WizardStep.Folders, Visibility.Visible, Visibility.Collapsed)
        StepNetwork.Visibility = If(s = WizardStep.Network, Visibility.Visible, Visibility.Collapsed)
        StepSummary.Visibility = If(s = WizardStep.Summary, Visibility.Visible, Visibility.Collapsed)
        StepDone.Visibility = If(s = WizardStep.Done, Visibility.Visible, Visibility.Collapsed)
        Dim list = Steps()
        ' Index of the current step in the list just computed; it drives the look of every
        ' progress item.
        Dim cur = list.IndexOf(s)
        Dim accentB = TryCast(FindResource("AccentFillColorDefaultBrush"), System.Windows.Media.Brush)
        Dim restB = TryCast(FindResource("ControlFillColorDefaultBrush"), System.Windows.Media.Brush)
        Dim fgAccent = TryCast(FindResource("TextOnAccentFillColorPrimaryBrush"), System.Windows.Media.Brush)
        Dim fg = TryCast(FindResource("TextFillColorPrimaryBrush"), System.Windows.Media.Brush)
        ' Earlier steps show a check mark, current and earlier use the accent brush, and later
        ' ones are dimmed. Example with four steps on Summary (cur = 2): ✓, ✓, bold "3", dimmed
        ' "4".
        StepList.ItemsSource = list.Select(
            Function(x, i) New StepItem With {
                .Number = If(i < cur, "✓", (i + 1).ToString()), .Title = StepTitle(x),
                .Opacity = If(i <= cur, 1.0, 0.55),
                .CircleBrush = If(i <= cur, accentB, restB),
                .NumberBrush = If(i <= cur, fgAccent, fg),
                .Weight = If(i = cur, FontWeights.SemiBold, FontWeights.Normal)
            }).ToList()
        ' Back is hidden on the first and the last step; Cancel is hidden only on Done.
        BackButton.Visibility = If(s = WizardStep.Welcome OrElse s = WizardStep.Done,
            Visibility.Collapsed, Visibility.Visible)
        CancelButton.Visibility = If(s = WizardStep.Done, Visibility.Collapsed, Visibility.Visible)
        Dim nextText As String
        Select Case s
            Case WizardStep.Welcome : nextText = "Los geht's"
            Case WizardStep.Summary : nextText = "Fertig stellen"
            Case WizardStep.Done : nextText = "Schließen"
            Case Else : nextText = "Weiter"
        End Select
        NextButton.Content = nextText
        NextButton.Icon = New Wpf.Ui.Controls.SymbolIcon With {
            .Symbol = If(s = WizardStep.Summary OrElse s = WizardStep.Done,
                Wpf.Ui.Controls.SymbolRegular.Checkmark24, Wpf.Ui.Controls.SymbolRegular.ArrowRight24)}
        ' The folder hint is set whenever the folder step is entered.
        If s = WizardStep.Folders Then UpdateFolderHint()
        If s = WizardStep.Network Then
            Dim srv = String.Join(", ", ServersWithoutLogin())
            NetworkText.Text =
                $"Sie haben ein Netzlaufwerk ausgewählt (Server {srv}). WelvoVio liest " &
                "im Hintergrund – auch wenn kein Fenster offen ist. Wie soll WelvoVio " &
                "sich dort anmelden?"
        End If
        ' The summary shows the same reduced list that Save writes.
        If s = WizardStep.Summary Then SummaryList.ItemsSource = Chosen()
        NextButton.Focus()
    End Sub

    ''' <summary>
    ''' Plain display data for one progress entry; ShowStep builds new instances each time instead
    ''' of updating them.
    ''' </summary>
    Public Class StepItem
        Public Property Number As String
        Public Property Title As String
        Public Property Opacity As Double
        Public Property CircleBrush As System.Windows.Media.Brush
        Public Property NumberBrush As System.Windows.Media.Brush
        Public Property Weight As FontWeight
    End Class

    Private Sub UpdateFolderHint()
        FolderHint.Text = "Tipp: Wählen Sie lieber wenige große Ordner als viele " &
            "kleine. Programme und Windows-Ordner müssen nicht durchsucht werden."
    End Sub

    ''' <summary>
    ''' Steps back within the current list, so from Summary it goes to Network only while a share
    ''' without login is still chosen.
    ''' </summary>
    Private Sub GoBack()
        Dim list = Steps()
        Dim i = list.IndexOf(_step)
        If i > 0 Then ShowStep(list(i - 1))
    End Sub

    ''' <summary>
    ''' Each step may refuse to advance by returning early; otherwise the next entry of the current
    ''' Steps list is shown.
    ''' </summary>
    Private Sub GoNext()
        Select Case _step
            Case WizardStep.Folders
                ' With nothing chosen the user stays on the folder step; Cancel is the way out
                ' without changes.
                If Chosen().Count = 0 Then
                    MessageBox.Show(Me,
                        "Bitte klicken Sie mindestens einen Ordner an, damit WelvoVio " &
                        "weiß, wo es suchen soll." & vbCrLf & vbCrLf &
                        "Wenn Sie nichts hinzufügen möchten, klicken Sie auf »Abbrechen«.",
                        "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
            ' Windows logon needs no input; a password logon needs a non-blank user name and a
            ' non-empty password.
            Case WizardStep.Network
                If UsePassword.IsChecked = True AndAlso
                   (UserBox.Text.Trim().Length = 0 OrElse PasswordBox.Password.Length = 0) Then
                    MessageBox.Show(Me,
                        "Bitte Benutzername und Passwort eingeben – oder " &
                        "»Meine Windows-Anmeldung verwenden« wählen.",
                        "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
            ' Only a successful save leads to Done; on failure the wizard stays on the summary.
            Case WizardStep.Summary
                If Not Save() Then Return
            ' Done is the last step, so it closes instead of advancing.
            Case WizardStep.Done
                Close()
                Return
        End Select
        ' Every step reaching this line has a successor in the list, so the index plus one stays
        ' in range.
        Dim list = Steps()
        ShowStep(list(list.IndexOf(_step) + 1))
    End Sub

    ''' <summary>Die Konfiguration vollständig kopieren (JSON-Roundtrip).</summary>
    Private Shared Function CopyConfig() As Core.AppConfig
        ' Serializing and deserializing with default options yields an independent copy of every
        ' property the serializer handles, so edits do not touch AppHost.Config until SaveConfig.
        Dim opts As System.Text.Json.JsonSerializerOptions = Nothing
        Return System.Text.Json.JsonSerializer.Deserialize(Of Core.AppConfig)(
            System.Text.Json.JsonSerializer.Serialize(AppHost.Config, opts), opts)
    End Function

    ''' <summary>
    ''' Writes only the shown flag, and only if it is not yet set; a failure is logged and the
    ''' wizard still opens.
    ''' </summary>
    Private Sub MarkShown()
        If AppHost.Config.FolderWizardShown Then Return
        Try
            Dim c = CopyConfig()
            c.FolderWizardShown = True
            AppHost.SaveConfig(c)
        Catch ex As Exception
            AppHost.Log.LogWarning("Ordner-Assistent: {Msg}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the choices to a configuration copy and saves it in one call; returns False when
    ''' saving fails.
    ''' </summary>
    Private Function Save() As Boolean
        Dim config = CopyConfig()
        Dim chosenFolders = Chosen()
        For Each t In chosenFolders
            ' Removes existing watched entries IsUnder the new folder before adding it, so the
            ' folder is not recorded twice.
            config.WatchedFolders.RemoveAll(Function(w) Core.PathUtil.IsUnder(w.Path, t.Path))
            config.WatchedFolders.Add(New Core.WatchedFolder With {.Path = t.Path, .Enabled = True})
            AddedFolders.Add(t.Path)
        Next
        ' One credential is created per server lacking a login, and all such servers receive the
        ' same user and password entered on the network step.
        For Each srv In ServersWithoutLogin()
            Dim cred As Core.ServerCredential
            ' The password is stored only in the form SecretProtector.Protect returns.
            If UsePassword.IsChecked = True Then
                cred = New Core.ServerCredential With {.Server = srv, .Username = UserBox.Text.Trim(),
                    .ProtectedPassword = Core.SecretProtector.Protect(PasswordBox.Password)}
            Else
                cred = New Core.ServerCredential With {.Server = srv, .UseLoggedOnUser = True}
            End If
            config.NetworkCredentials.Add(cred)
            AddedCredentials.Add(cred)
        Next
        ' Set again here because MarkShown may have failed.
        config.FolderWizardShown = True
        Try
            AppHost.SaveConfig(config)
        Catch ex As Exception
            ' Nothing was persisted, so the reported lists are emptied and the user may try again.
            AddedFolders.Clear()
            AddedCredentials.Clear()
            MessageBox.Show(Me, "Die Auswahl konnte nicht gespeichert werden:" & vbCrLf & ex.Message,
                "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
        ' Clears the entered password from the form once it is saved.
        PasswordBox.Password = ""
        AppHost.Log.LogInformation("Ordner-Assistent: {Count} Ordner hinzugefuegt", chosenFolders.Count)
        ' The host is notified only after a successful save, when AddedFolders and
        ' AddedCredentials are final.
        RaiseEvent Completed(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>Zählt im Hintergrund, wie viele Dateien in der Kachel liegen –
    ''' gedeckelt, damit es fix fertig ist.</summary>
    Private Async Sub CountFilesAsync(tile As WizardFolder)
        ' Started without being awaited; the token is read before the work starts so a window
        ' closed meanwhile stops the loop.
        Dim tok = _cts.Token
        ' Counting runs on a pool thread; the code after Await updates Info back on the window's
        ' thread.
        Dim n = Await Task.Run(Function()
                                   Dim c As Integer = 0
                                   Try
                                       Dim opt As New System.IO.EnumerationOptions With {
                                           .RecurseSubdirectories = True, .IgnoreInaccessible = True,
                                           .AttributesToSkip = IO.FileAttributes.System Or IO.FileAttributes.ReparsePoint
                                       }
                                       For Each entry In System.IO.Directory.EnumerateFiles(tile.Path, "*", opt)
                                           c += 1
                                           ' Stops one file past the cap or on cancel. Example: at
                                           ' 50,001 files c exceeds 50,000 and the loop ends.
                                           If c > CountLimit OrElse tok.IsCancellationRequested Then Exit For
                                       Next
                                   Catch ex As IO.IOException
                                       ' A folder that cannot be read returns -1, which shows the
                                       ' path instead of a count.
                                       Return -1
                                   Catch ex As UnauthorizedAccessException
                                       Return -1
                                   End Try
                                   Return c
                               End Function)
        ' After the window closes the tile is left unchanged.
        If tok.IsCancellationRequested Then Return
        ' Maps the result to text: -1 gives the path, a value over the cap gives "more than
        ' 50,000", 1 gives the singular, anything else the formatted count.
        tile.Info = If(n < 0, tile.Path,
            If(n > CountLimit, $"mehr als {CountLimit:N0} Dateien",
            If(n = 1, "1 Datei", $"{n:N0} Dateien")))
    End Sub

End Class
