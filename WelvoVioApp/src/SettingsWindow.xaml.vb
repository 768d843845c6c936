' Edits a deep copy of the application configuration, so nothing reaches AppHost.Config until
' OnSave hands the copy to AppHost.SaveConfig; Cancel simply closes. Watched folders, excluded
' paths and network credentials live in observable collections bound to the lists and are copied
' back into the configuration only on save. Folder and exclusion entries are normalized to UNC
' form and checked against the existing entries for nesting, and UpdateFolderNote warns which
' indexed areas saving would delete. One credential form serves both adding and editing, driven by
' _editingCredential and _suggestedServer and committed by ApplyCredential. While the window is
' open it follows the indexer status service and shows progress and per-root state.
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Wpf.Ui.Appearance
Imports WelvoVio.Core
Imports WelvoVio.Indexing
Imports WelvoVio.Licensing

Partial Public Class SettingsWindow
    Inherits Wpf.Ui.Controls.FluentWindow

    ''' <summary>
    ''' Per-user Run key; autostart counts as on exactly when a value named RunValue exists under
    ''' it.
    ''' </summary>
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' Also used as the caption of every message box in this window.
    ''' </summary>
    Private Const RunValue As String = "WelvoVio"

    ''' <summary>
    ''' Frozen brushes are immutable, which lets these static instances be shared by all windows and
    ''' threads.
    ''' </summary>
    Private Shared ReadOnly OkBrush As Brush = Freeze(New SolidColorBrush(Color.FromRgb(&H2E, &H9E, &H44)))
    Private Shared ReadOnly ErrorBrush As Brush = Freeze(New SolidColorBrush(Color.FromRgb(&HD1, &H34, &H38)))
    Private Shared ReadOnly WaitBrush As Brush = Freeze(New SolidColorBrush(Color.FromRgb(&HC1, &H8A, &H0)))

    ''' <summary>
    ''' Returns the same brush it froze, so it can be used inline in the static initializers above.
    ''' </summary>
    Private Shared Function Freeze(b As SolidColorBrush) As Brush
        b.Freeze()
        Return b
    End Function

    ''' <summary>
    ''' Editable row for FolderList, copied from WatchedFolder in LoadValues and back in OnSave.
    ''' </summary>
    Public Class FolderEntry
        Public Property Path As String
        Public Property Enabled As Boolean
    End Class

    ''' <summary>
    ''' Working copy of a ServerCredential; ProtectedPassword holds SecretProtector output, and the
    ''' form never shows or keeps the plain password.
    ''' </summary>
    Public Class CredentialEntry
        Public Property Server As String
        Public Property Username As String
        Public Property ProtectedPassword As String
        Public Property UseLoggedOnUser As Boolean
        ''' <summary>
        ''' List text; in logged-on-user mode no user name is shown because ApplyCredential stores
        ''' an empty one.
        ''' </summary>
        Public ReadOnly Property Display As String
            Get
                If UseLoggedOnUser Then Return "angemeldeter Windows-Benutzer"
                Return "Benutzer: " & Username
            End Get
        End Property
    End Class

    ''' <summary>
    ''' These collections are the editing state; the matching _cfg lists are overwritten from them
    ''' only in OnSave.
    ''' </summary>
    Private ReadOnly _folders As New ObservableCollection(Of FolderEntry)()
    Private ReadOnly _credentials As New ObservableCollection(Of CredentialEntry)()
    Private ReadOnly _excluded As New ObservableCollection(Of String)()
    ''' <summary>
    ''' Nothing means the form adds a new entry; otherwise ApplyCredential replaces this exact
    ''' instance in _credentials.
    ''' </summary>
    Private _editingCredential As CredentialEntry
    Private _cfg As AppConfig
    ''' <summary>
    ''' Hotkey in HotkeyManager.Format form; HotkeyBox only ever shows the display text, so this
    ''' field is what gets saved.
    ''' </summary>
    Private _hotkeyText As String
    ''' <summary>
    ''' Set only when AddFolder opens the form for a newly added network folder; it only changes the
    ''' hint text.
    ''' </summary>
    Private _suggestedServer As String

    Public Sub New()
        InitializeComponent()
        SystemThemeWatcher.Watch(Me)

        ' A JSON round trip yields an independent copy, so edits and a later Cancel leave the live
        ' configuration untouched.
        _cfg = JsonSerializer.Deserialize(Of AppConfig)(JsonSerializer.Serialize(AppHost.Config))

        ' Runs before the CollectionChanged handlers are attached, so filling the lists does not
        ' trigger UpdateFolderNote.
        LoadValues()

        AddHandler AddFolderButton.Click, AddressOf OnAddFolder
        AddHandler AddPathButton.Click,
            Sub()
                PathInputPanel.Visibility = Visibility.Visible
                PathInput.Focus()
            End Sub
        AddHandler PathInputOk.Click, Sub() AddPathFromInput()
        AddHandler PathInput.KeyDown,
            Sub(s, e)
                If e.Key = Key.Enter Then AddPathFromInput()
            End Sub
        AddHandler RemoveFolderButton.Click,
            Sub()
                Dim f = TryCast(FolderList.SelectedItem, FolderEntry)
                If f IsNot Nothing Then _folders.Remove(f)
            End Sub
        ' CollectionChanged fires only on add and remove; toggling a row's Enabled flag is caught
        ' by the click handler on FolderList below.
        AddHandler _folders.CollectionChanged, Sub() UpdateFolderNote()
        AddHandler _excluded.CollectionChanged, Sub() UpdateFolderNote()
        AddHandler AddExcludedButton.Click, Sub() AddExcluded()
        AddHandler RemoveExcludedButton.Click,
            Sub()
                Dim x = TryCast(ExcludedPathList.SelectedItem, String)
                If x IsNot Nothing Then _excluded.Remove(x)
            End Sub
        AddHandler WizardButton.Click, Sub() OpenWizard()
        ' Clicks from any ButtonBase inside the list, such as a row's check box, bubble up here
        ' and recompute the note after Enabled changes.
        FolderList.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(Sub(s, e) UpdateFolderNote()))
        ' PreviewKeyDown lets OnHotkeyKeyDown see and swallow keys before the text box would
        ' insert them.
        AddHandler HotkeyBox.PreviewKeyDown, AddressOf OnHotkeyKeyDown
        AddHandler SaveButton.Click, AddressOf OnSave
        AddHandler CancelButton.Click, Sub() Close()

        ' No entry and no server: an empty form for a new credential.
        AddHandler AddCredentialButton.Click, Sub() ShowCredentialPanel(Nothing, Nothing)
        AddHandler EditCredentialButton.Click,
            Sub()
                Dim e = TryCast(CredentialList.SelectedItem, CredentialEntry)
                If e IsNot Nothing Then ShowCredentialPanel(e, Nothing)
            End Sub
        AddHandler CredentialList.MouseDoubleClick,
            Sub()
                Dim e = TryCast(CredentialList.SelectedItem, CredentialEntry)
                If e IsNot Nothing Then ShowCredentialPanel(e, Nothing)
            End Sub
        AddHandler RemoveCredentialButton.Click,
            Sub()
                Dim e = TryCast(CredentialList.SelectedItem, CredentialEntry)
                If e IsNot Nothing Then _credentials.Remove(e)
                ' Removing the entry that is open in the form also drops its edit.
                If e IsNot Nothing AndAlso e Is _editingCredential Then CredentialPanel.Visibility = Visibility.Collapsed
            End Sub
        AddHandler CredOkButton.Click, Sub() ApplyCredential()
        AddHandler CredModeUser.Checked, Sub() UpdateCredentialMode()
        AddHandler CredModePassword.Checked, Sub() UpdateCredentialMode()
        AddHandler CredCancelButton.Click, Sub() CredentialPanel.Visibility = Visibility.Collapsed

        ' The status service may be absent; the handler is removed on Closed so the service no
        ' longer holds or updates this closed window.
        If AppHost.Status IsNot Nothing Then
            AddHandler AppHost.Status.Updated, AddressOf OnStatusUpdated
            AddHandler Closed, Sub() RemoveHandler AppHost.Status.Updated, AddressOf OnStatusUpdated
            ' Shows the cached state at once; RefreshAsync is not awaited, its result arrives
            ' later through Updated.
            OnStatusUpdated(Nothing, AppHost.Status.Current)
            AppHost.Status.RefreshAsync()
        End If
    End Sub

    Private Sub LoadValues()
        ' WatchedFolders is used as is, while the other lists below fall back to empty when
        ' missing.
        For Each f In _cfg.WatchedFolders
            _folders.Add(New FolderEntry With {.Path = f.Path, .Enabled = f.Enabled})
        Next
        FolderList.ItemsSource = _folders

        For Each p In If(_cfg.ExcludedPaths, New List(Of String)())
            _excluded.Add(p)
        Next
        ExcludedPathList.ItemsSource = _excluded

        For Each c In If(_cfg.NetworkCredentials, New List(Of ServerCredential)())
            _credentials.Add(New CredentialEntry With {
                .Server = c.Server, .Username = c.Username, .ProtectedPassword = c.ProtectedPassword,
                .UseLoggedOnUser = c.UseLoggedOnUser})
        Next
        CredentialList.ItemsSource = _credentials

        _hotkeyText = _cfg.Hotkey
        HotkeyBox.Text = HotkeyManager.ToDisplayText(_cfg.Hotkey)
        MaxResultsBox.Value = _cfg.MaxResults
        OcrSwitch.IsChecked = _cfg.OcrEnabled
        ' Failure to query OCR languages only blanks the info line and does not stop the window
        ' from loading.
        Try
            Dim langs = OcrService.InstalledLanguages()
            OcrInfo.Text = If(langs.Count = 0, "Keine OCR-Sprache installiert (Windows-Einstellungen > Zeit und Sprache).",
                "Installierte OCR-Sprachen: " & String.Join(", ", langs))
        Catch
            OcrInfo.Text = ""
        End Try
        MaxFileSizeBox.Value = _cfg.MaxFileSizeMB
        MaxTextBox.Value = _cfg.MaxTextMB
        MaxOcrPagesBox.Value = _cfg.MaxOcrPages
        NetworkRescanBox.Value = _cfg.NetworkRescanMinutes
        ThreadsBox.Value = _cfg.IndexerThreads
        ' One name or pattern per line; Lines turns the text back into a list on save.
        ExcludedFoldersBox.Text = String.Join(vbCrLf, _cfg.ExcludedFolderNames)
        ExcludedFilesBox.Text = String.Join(vbCrLf, _cfg.ExcludedFilePatterns)

        ' Autostart is read from the registry, not from the configuration.
        AutostartSwitch.IsChecked = IsAutostartEnabled()
        UpdateSwitch.IsChecked = _cfg.CheckForUpdates

        ' Lizenzportal: Override leer geht an die eingebaute Adresse.
        PortalUrlBox.Text = If(_cfg.PortalUrlOverride, "")
        ' An empty override means the built-in address, which is shown as placeholder and hint.
        PortalUrlBox.PlaceholderText = AppHost.License.DefaultPortalUrl()
        PortalUrlInfo.Text = "Leer = Standard: " & AppHost.License.DefaultPortalUrl()
        AddHandler PortalResetButton.Click, Sub() PortalUrlBox.Text = ""
        LicenseInfo.Text = LicenseGuard.Describe(AppHost.License.Evaluate())
        AddHandler LicenseButton.Click, Sub() CType(Application.Current, Application).ShowLicense()
        ConfigPathText.Text = AppPaths.ConfigFile
    End Sub

    ''' <summary>
    ''' Each picked folder goes through AddFolder separately, so one rejected folder does not block
    ''' the others.
    ''' </summary>
    Private Sub OnAddFolder(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFolderDialog With {
            .Multiselect = True, .Title = "Ordner für die Indexierung auswählen"}
        If dlg.ShowDialog(Me) = True Then
            For Each f In dlg.FolderNames
                AddFolder(f)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Input is trimmed; empty or blank input just closes the panel without adding anything.
    ''' </summary>
    Private Sub AddPathFromInput()
        If Not String.IsNullOrWhiteSpace(PathInput.Text) Then AddFolder(PathInput.Text.Trim())
        PathInput.Text = ""
        PathInputPanel.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Lists what saving would delete: roots the saved copy reports as active that no enabled list
    ''' entry covers, plus newly excluded paths not inside an active exclusion or an already listed
    ''' root. Example: unchecking an active root \\srv\a puts it in the note, and a new exclusion
    ''' \\srv\a\x is then not listed separately.
    ''' </summary>
    Private Sub UpdateFolderNote()
        Dim folderPaths = _folders.Where(Function(f) f.Enabled).Select(Function(f) PathUtil.Normalize(f.Path)).ToList()
        ' Without a configuration there is nothing indexed yet, so the note stays empty.
        Dim noteRoots As List(Of String) = If(_cfg Is Nothing, New List(Of String)(),
            _cfg.ActiveRoots().Where(Function(p) Not folderPaths.Any(Function(a) PathUtil.IsUnder(p, a))).ToList())
        If _cfg IsNot Nothing Then
            Dim activeExclusions = _cfg.ActiveExclusions()
            noteRoots.AddRange(_excluded.Select(Function(p) PathUtil.Normalize(p)) _
                .Where(Function(p) Not activeExclusions.Any(Function(b) PathUtil.IsUnder(p, b)) AndAlso
                    Not noteRoots.Any(Function(r) PathUtil.IsUnder(p, r))))
        End If
        ' One path is named inline; several are only counted, and the tooltip lists all of them.
        FolderNote.Visibility = If(noteRoots.Count > 0, Visibility.Visible, Visibility.Collapsed)
        FolderNote.Text = If(noteRoots.Count = 1,
            "Beim Speichern werden die Daten dieses Ordners aus der Datenbank gelöscht: " & noteRoots(0),
            $"Beim Speichern werden die Daten von {noteRoots.Count} Ordnern aus der Datenbank gelöscht.")
        FolderNote.ToolTip = String.Join(vbLf, noteRoots)
    End Sub

    Private Sub AddExcluded()
        ' The null-conditional gives Nothing when no folder row is selected, leaving the dialog's
        ' start folder unset.
        Dim selectedFolder = TryCast(FolderList.SelectedItem, FolderEntry)?.Path
        Dim dlg As New Microsoft.Win32.OpenFolderDialog With {
            .Multiselect = True, .Title = "Ordner auswählen, die WelvoVio nicht durchsuchen soll"}
        ' Unter dem gewählten Hauptordner starten.
        If selectedFolder IsNot Nothing AndAlso IO.Directory.Exists(selectedFolder) Then _
            dlg.InitialDirectory = selectedFolder
        If dlg.ShowDialog(Me) <> True Then Return
        For Each folder In dlg.FolderNames
            ' Zugeordnete Netzlaufwerke wie beim Hinzufügen als UNC-Pfad ablegen.
            Dim excl As String
            Try
                ' Normalize, map a drive letter to UNC, normalize again so comparisons match the
                ' stored form; a path that fails this is skipped silently.
                excl = PathUtil.Normalize(PathUtil.ToUncPath(PathUtil.Normalize(folder)))
            Catch ex As Exception
                Continue For
            End Try
            ' Already covered by an existing exclusion, so adding it would change nothing.
            If _excluded.Any(Function(x) PathUtil.IsUnder(excl, x)) Then Continue For

            ' An exclusion only matters inside a watched folder, enabled or not.
            Dim parent = _folders.FirstOrDefault(Function(f) PathUtil.IsUnder(excl, f.Path))
            If parent Is Nothing Then
                MessageBox.Show(Me, $"Der Ordner liegt in keinem der überwachten Ordner und wird ohnehin nicht durchsucht:{vbCrLf}{excl}",
                    RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
                Continue For
            End If

            ' Excluding the watched folder itself is refused; disabling or removing it is the way
            ' to stop indexing it.
            If String.Equals(PathUtil.Normalize(parent.Path), excl, StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show(Me, "Das ist ein überwachter Ordner selbst. Um ihn nicht mehr zu durchsuchen, bitte oben »Entfernen« verwenden oder das Häkchen entfernen.", RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
                Continue For
            End If

            ' The new exclusion covers narrower ones: adding \\srv\a\x removes an existing
            ' \\srv\a\x\y before \\srv\a\x is added.
            For Each e In _excluded.Where(Function(x) PathUtil.IsUnder(x, excl)).ToList()
                _excluded.Remove(e)
            Next
            _excluded.Add(excl)
        Next
    End Sub

    ''' <summary>
    ''' The wizard result is merged only when its Completed event fires; closing it otherwise leaves
    ''' the lists unchanged.
    ''' </summary>
    Private Sub OpenWizard()
        Dim win = CType(Application.Current, Application).ShowFolderWizard(Me)
        AddHandler win.Completed,
            Sub()
                For Each added In win.AddedFolders
                    ' Existing entries under a newly added folder are dropped so no folder is
                    ' indexed twice.
                    For Each dupe In _folders.Where(Function(f) PathUtil.IsUnder(f.Path, added)).ToList()
                        _folders.Remove(dupe)
                    Next
                    _folders.Add(New FolderEntry With {.Path = added, .Enabled = True})
                Next
                For Each cred In win.AddedCredentials
                    ' A server that already has a credential keeps it; the wizard's entry is
                    ' ignored.
                    If FindCredentialEntry(cred.Server) Is Nothing Then
                        _credentials.Add(New CredentialEntry With {.Server = cred.Server,
                            .Username = cred.Username, .ProtectedPassword = cred.ProtectedPassword,
                            .UseLoggedOnUser = cred.UseLoggedOnUser})
                    End If
                Next
                ' Refreshes the base list from the live AppHost.Config so UpdateFolderNote
                ' compares against that list instead of the one loaded at window open.
                _cfg.WatchedFolders = New List(Of WatchedFolder)(AppHost.Config.WatchedFolders)
                ' Kept in the copy so the next save does not overwrite the flag with its old
                ' value.
                _cfg.FolderWizardShown = True
                UpdateFolderNote()
            End Sub
    End Sub

    ' Überwachte Ordner und ihre Unterordner werden in der Datenbank geführt.
    ' Überwacht man blind einen weiteren, darunter liegenden Ordner hinzu,
    ' sind dessen Daten dort sonst als Doppelte enthalten.
    Private Sub AddFolder(input As String)
        ' Same normalize, UNC, normalize chain as AddExcluded, but a failure here is reported
        ' instead of skipped.
        Dim folder As String
        Try
            folder = PathUtil.Normalize(PathUtil.ToUncPath(PathUtil.Normalize(input)))
        Catch ex As Exception
            MessageBox.Show(Me, $"Ungültiger Pfad: {input}{vbCrLf}{ex.Message}", RunValue, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End Try

        ' Exact duplicates, ignoring case, are dropped without a message.
        If _folders.Any(Function(x) String.Equals(x.Path, folder, StringComparison.OrdinalIgnoreCase)) Then Return

        ' Only checks whether the new folder lies below an existing one; existing folders below
        ' the new one stay in the list.
        Dim parent = _folders.FirstOrDefault(Function(f) PathUtil.IsUnder(folder, f.Path))
        If parent IsNot Nothing Then
            MessageBox.Show(Me, $"Der Ordner liegt bereits unterhalb von{vbCrLf}{parent.Path}{vbCrLf}und wird schon überwacht.",
                RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' An unreachable folder may still be added after the user confirms.
        If Not IO.Directory.Exists(folder) Then
            If MessageBox.Show(Me, $"Der Ordner ist derzeit nicht erreichbar:{vbCrLf}{folder}{vbCrLf}{vbCrLf}Trotzdem hinzufügen? Er wird indexiert, sobald er erreichbar ist.",
                    RunValue, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        End If
        ' Netzlaufwerke werden als UNC-Pfad abgelegt, damit der Indexierungsdienst
        ' sie unabhängig von Laufwerksbuchstabe und Benutzer erreicht.
        If PathUtil.IsNetworkPath(folder) AndAlso Not folder.StartsWith("\\") Then _
            MessageBox.Show(Me, "Das Netzlaufwerk konnte nicht in einen UNC-Pfad umgewandelt werden. Der Indexierungsdienst kann Laufwerksbuchstaben nicht sehen - bitte den Pfad als \\server\freigabe eingeben.",
                RunValue, MessageBoxButton.OK, MessageBoxImage.Warning)

        ' New folders start enabled.
        _folders.Add(New FolderEntry With {.Path = folder, .Enabled = True})

        ' Fremden Server erkannt: Ohne Anmeldung kann der Dienst dort nicht indexieren.
        Dim server = NetworkShare.ServerName(folder)
        If server IsNot Nothing AndAlso FindCredentialEntry(server) Is Nothing Then _
            ShowCredentialPanel(Nothing, server)
    End Sub

    ''' <summary>
    ''' Compares NormalizeServer results ignoring case, so differently written names for the same
    ''' server find the same entry.
    ''' </summary>
    Private Function FindCredentialEntry(server As String) As CredentialEntry
        Dim key = ServerCredential.NormalizeServer(server)
        Return _credentials.FirstOrDefault(Function(c) String.Equals(
            ServerCredential.NormalizeServer(c.Server), key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Resets the whole form from the entry or the suggestion; the password box always starts empty
    ''' because only the protected form is stored.
    ''' </summary>
    Private Sub ShowCredentialPanel(entry As CredentialEntry, suggestedServer As String)
        _editingCredential = entry
        _suggestedServer = suggestedServer
        ' An edited entry's server wins over the suggestion; with neither, the field is empty.
        CredServerBox.Text = If(entry?.Server, If(suggestedServer, ""))
        CredUserBox.Text = If(entry?.Username, "")
        CredPasswordBox.Password = ""
        ' Setting the radios raises Checked, but only for a changed state, so UpdateCredentialMode
        ' is also called explicitly afterwards.
        CredModePassword.IsChecked = Not (If(entry?.UseLoggedOnUser, False))
        CredModeUser.IsChecked = If(entry?.UseLoggedOnUser, False)
        UpdateCredentialMode()
        Tabs.SelectedItem = NetworkTab
        CredentialPanel.Visibility = Visibility.Visible
        CredentialPanel.BringIntoView()
        ' Focus goes to the first field still to fill in.
        If String.IsNullOrEmpty(CredServerBox.Text) Then
            CredServerBox.Focus()
        Else
            CredUserBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The hint is chosen in order: logged-on-user mode, editing an explicit entry (empty password
    ''' keeps it), suggested server, and otherwise the general note.
    ''' </summary>
    Private Sub UpdateCredentialMode()
        Dim explicit As Boolean = CredModePassword.IsChecked.GetValueOrDefault()
        CredUserBox.IsEnabled = explicit
        CredPasswordBox.IsEnabled = explicit
        If Not explicit Then
            CredHint.Text = $"Der Dienst verwendet die Netzwerkanmeldung von {Environment.UserDomainName}\{Environment.UserName} (bzw. des jeweils angemeldeten Benutzers). " &
                "Indexiert wird nur, solange ein Benutzer angemeldet ist."
        ElseIf _editingCredential IsNot Nothing AndAlso Not _editingCredential.UseLoggedOnUser Then
            CredHint.Text = "Passwort leer lassen, um das gespeicherte Passwort zu behalten."
        ElseIf _suggestedServer IsNot Nothing Then
            CredHint.Text = $"Der Ordner liegt auf dem Server {_suggestedServer}. Damit der Indexierungsdienst ihn lesen kann, bitte einen Benutzer mit Leserechten angeben."
        Else
            CredHint.Text = "Funktioniert auch, wenn niemand angemeldet ist."
        End If
    End Sub

    ''' <summary>
    ''' Returns False on any validation failure so OnSave can stop; on success the form closes and
    ''' the list holds a new entry object.
    ''' </summary>
    Private Function ApplyCredential() As Boolean
        Dim server = ServerCredential.NormalizeServer(CredServerBox.Text)
        Dim useUser As Boolean = CredModeUser.IsChecked.GetValueOrDefault()
        Dim user As String = CredUserBox.Text.Trim()
        Dim pwd As String = CredPasswordBox.Password

        If server.Length = 0 Then
            MessageBox.Show(Me, "Bitte den Server angeben.", RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim existing = FindCredentialEntry(server)
        ' The entry being edited may keep its own server; any other entry for the same server
        ' blocks saving.
        If existing IsNot Nothing AndAlso Not ReferenceEquals(existing, _editingCredential) Then
            MessageBox.Show(Me, $"Für den Server {server} ist bereits eine Anmeldung hinterlegt. Bitte diese ändern.",
                RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Dim entry As CredentialEntry
        If useUser Then
            ' Logged-on-user mode stores no user name or password.
            entry = New CredentialEntry With {.Server = server, .UseLoggedOnUser = True, .Username = "", .ProtectedPassword = ""}
        Else
            If user.Length = 0 Then
                MessageBox.Show(Me, "Bitte den Benutzer angeben.", RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
            ' An empty password keeps the stored one only when editing an explicit entry that has
            ' one; switching an entry from logged-on-user mode to explicit needs a new password.
            Dim keep As Boolean = pwd.Length = 0 AndAlso _editingCredential IsNot Nothing AndAlso
                Not _editingCredential.UseLoggedOnUser AndAlso
                Not String.IsNullOrEmpty(_editingCredential.ProtectedPassword)
            If pwd.Length = 0 AndAlso Not keep Then
                MessageBox.Show(Me, "Bitte ein Passwort angeben.", RunValue, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
            Dim protectedPwd = If(keep, _editingCredential.ProtectedPassword, SecretProtector.Protect(pwd))
            entry = New CredentialEntry With {
                .Server = server, .Username = user, .ProtectedPassword = protectedPwd}
        End If

        If _editingCredential IsNot Nothing Then
            ' Replacing at the same index keeps list order and makes the list redraw, since a new
            ' object is stored; the remove handler collapses the form, so the edited entry is
            ' still in the list here.
            _credentials(_credentials.IndexOf(_editingCredential)) = entry
        Else
            _credentials.Add(entry)
        End If
        CredPasswordBox.Password = ""
        CredentialPanel.Visibility = Visibility.Collapsed
        Return True
    End Function

    ''' <summary>
    ''' Builds the hotkey from the key pressed with its modifiers; Handled stops the box from typing
    ''' characters.
    ''' </summary>
    Private Sub OnHotkeyKeyDown(sender As Object, e As KeyEventArgs)
        e.Handled = True
        ' With Alt held, WPF reports Key.System and puts the real key in SystemKey; for Ctrl+Alt+F
        ' this yields F.
        Dim pressedKey = If(e.Key = Key.System, e.SystemKey, e.Key)
        Select Case pressedKey
            Case Key.LeftCtrl, Key.RightCtrl, Key.LeftAlt, Key.RightAlt, Key.LeftShift, Key.RightShift, Key.LWin, Key.RWin
                ' A lone modifier press changes nothing; the combination is recorded when the main
                ' key follows.
                Return ' nur eine Zusatztaste: auf die eigentliche Taste warten
        End Select
        Dim mods = Keyboard.Modifiers
        ' A key without modifiers is rejected and _hotkeyText keeps its previous value.
        If mods = ModifierKeys.None Then
            HotkeyBox.Text = "Bitte mit Strg, Alt, Umschalt oder Win kombinieren"
            Return
        End If
        _hotkeyText = HotkeyManager.Format(mods, pressedKey)
        HotkeyBox.Text = HotkeyManager.ToDisplayText(_hotkeyText)
    End Sub

    ''' <summary>
    ''' Splits on CR and LF separately, so CRLF leaves empty pieces that are dropped; lines are
    ''' trimmed, blanks removed and duplicates removed ignoring case, keeping the first.
    ''' </summary>
    Private Shared Function Lines(text As String) As List(Of String)
        Return text.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries) _
            .Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Steps run in order: commit an open credential form, check and confirm the portal address,
    ''' copy all values into _cfg, save, then set autostart and close; any early Return leaves the
    ''' window open.
    ''' </summary>
    Private Sub OnSave(sender As Object, e As RoutedEventArgs)
        ' Steht ein angefangener Zugang offen, erst übernehmen - sonst würde er
        ' still verworfen, der Nutzer aber glauben, er sei gespeichert.
        If CredentialPanel.Visibility = Visibility.Visible AndAlso CredServerBox.Text.Trim().Length > 0 AndAlso
                (CredModeUser.IsChecked = True OrElse CredUserBox.Text.Trim().Length > 0 OrElse
                 CredPasswordBox.Password.Length > 0) AndAlso
                Not ApplyCredential() Then Return

        ' Eigene Portaladresse abfangen, bevor die Einstellungen übernommen sind.
        Dim portal = PortalUrlBox.Text.Trim().TrimEnd("/"c)
        If portal.Length > 0 AndAlso Not PortalClientBase.IsAllowedUrl(portal) Then
            Tabs.SelectedItem = GeneralTab
            MessageBox.Show(Me, "Die Adresse des Lizenzportals muss mit https:// beginnen.",
                RunValue, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Only a new non-empty address needs confirmation, with Cancel as default; clearing the
        ' override back to the built-in address does not ask.
        If portal.Length > 0 AndAlso portal <> If(_cfg.PortalUrlOverride, "") AndAlso
                MessageBox.Show(Me, $"WelvoVio verwendet künftig dieses Lizenzportal:{vbCrLf}{portal}{vbCrLf}{vbCrLf}Bitte nur fortfahren, wenn der Anbieter Ihnen diese Adresse genannt hat.",
                    RunValue, MessageBoxButton.OKCancel, MessageBoxImage.Warning, MessageBoxResult.Cancel) <> MessageBoxResult.OK Then Return

        _cfg.PortalUrlOverride = portal

        _cfg.NetworkCredentials = _credentials.Select(Function(c) New ServerCredential With {
            .Server = c.Server, .Username = c.Username, .ProtectedPassword = c.ProtectedPassword,
            .UseLoggedOnUser = c.UseLoggedOnUser}).ToList()
        _cfg.ExcludedPaths = _excluded.ToList()

        _cfg.WatchedFolders = _folders.Select(Function(f) New WatchedFolder With {.Path = f.Path, .Enabled = f.Enabled}).ToList()
        _cfg.Hotkey = _hotkeyText
        ' An empty number box has no Value, so the fixed default here is saved instead.
        _cfg.MaxResults = CInt(If(MaxResultsBox.Value, 500))
        _cfg.OcrEnabled = OcrSwitch.IsChecked.GetValueOrDefault()
        _cfg.MaxFileSizeMB = CInt(If(MaxFileSizeBox.Value, 100))
        _cfg.MaxTextMB = CInt(If(MaxTextBox.Value, 5))
        _cfg.MaxOcrPages = CInt(If(MaxOcrPagesBox.Value, 200))
        _cfg.NetworkRescanMinutes = CInt(If(NetworkRescanBox.Value, 15))
        _cfg.IndexerThreads = CInt(If(ThreadsBox.Value, 2))
        _cfg.CheckForUpdates = UpdateSwitch.IsChecked.GetValueOrDefault()
        _cfg.ExcludedFolderNames = Lines(ExcludedFoldersBox.Text)
        _cfg.ExcludedFilePatterns = Lines(ExcludedFilesBox.Text)
        Try
            ' A failed save keeps the window open and leaves autostart unchanged.
            AppHost.SaveConfig(_cfg)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(Me, "Keine Schreibrechte für die Konfiguration:" & vbCrLf &
                AppPaths.ConfigFile & vbCrLf & vbCrLf &
                "Bitte WelvoVio neu installieren oder den Administrator fragen.",
                RunValue, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        Catch ex As Exception
            MessageBox.Show(Me, "Speichern fehlgeschlagen: " & ex.Message, RunValue, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try
        ' Autostart is written only after the configuration was saved.
        SetAutostart(AutostartSwitch.IsChecked.GetValueOrDefault())
        Close()
    End Sub

    Private Shared Function IsAutostartEnabled() As Boolean
        Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey)
            ' OpenSubKey gives Nothing for a missing key, so the null-conditional makes that count
            ' as disabled.
            Return k?.GetValue(RunValue) IsNot Nothing
        End Using
    End Function

    Private Shared Sub SetAutostart(enabled As Boolean)
        ' CreateSubKey opens the key writable, creating it if needed.
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RunKey)
            If enabled Then
                ' The path is quoted so a path with spaces starts correctly at logon.
                k.SetValue(RunValue, $"""{Environment.ProcessPath}""")
            ElseIf k.GetValue(RunValue) IsNot Nothing Then
                k.DeleteValue(RunValue)
            End If
        End Using
    End Sub

    ' Fortschritt und aktuell bearbeiteter Ordner aus dem Indexierungsdienst.
    Private Sub OnStatusUpdated(sender As Object, st As IndexerStatus)
        ' Taken once so every StatusFormatter call in this update uses the same instant.
        Dim now = DateTime.Now
        ' Nothing arrives from the first call when no status is cached yet.
        If st Is Nothing Then
            ' Kein Dienst oder kein Zugriff: letzten Fehler anzeigen, statt
            ' fest "wird geladen" zu behaupten.
            StatusHeadline.Text = If(AppHost.Status?.LastError, "Status wird geladen ...")
            StatusProgress.Visibility = Visibility.Collapsed
            StatusDetail.Text = ""
            RootStatusList.ItemsSource = Nothing
            StatusInfo.Text = ""
            Return
        End If

        Dim alive = StatusFormatter.IsAlive(st, now)
        StatusHeadline.Text = StatusFormatter.Headline(st, now)
        Dim p = StatusFormatter.Percent(st)
        ' Determinate bar when a percentage is known, moving bar while only a folder scan runs,
        ' hidden when the service does not answer.
        If alive AndAlso p IsNot Nothing Then
            StatusProgress.Visibility = Visibility.Visible
            StatusProgress.IsIndeterminate = False
            StatusProgress.Value = p.Value
        ElseIf alive AndAlso Not String.IsNullOrEmpty(st.ScanFolder) Then
            StatusProgress.Visibility = Visibility.Visible
            StatusProgress.IsIndeterminate = True
        Else
            StatusProgress.Visibility = Visibility.Collapsed
            StatusProgress.IsIndeterminate = False
        End If

        Dim noteLines As New List(Of String)
        ' Throughput, remaining time and current file are shown only while the service answers.
        If alive Then
            Dim fpm = StatusFormatter.FilesPerMinute(st, now)
            Dim remaining = StatusFormatter.Remaining(st, now)
            If p IsNot Nothing Then
                Dim run = $"{st.ActiveWorkers} aktiv · {StatusFormatter.N(st.QueueLength)} wartend"
                If fpm IsNot Nothing Then run &= $" · {StatusFormatter.N(CLng(fpm.Value))} Dateien/min"
                If remaining IsNot Nothing Then run &= $" · noch ca. {StatusFormatter.FormatDuration(remaining.Value)}"
                noteLines.Add(run)
            End If
            If Not String.IsNullOrEmpty(st.ScanFolder) Then noteLines.Add($"Durchsucht: {st.ScanFolder} ({StatusFormatter.N(st.ScanFiles)} Dateien gefunden)")
            If p IsNot Nothing AndAlso Not String.IsNullOrEmpty(st.LastFile) Then noteLines.Add("Aktuell: " & st.LastFile)
        End If
        StatusDetail.Text = String.Join(vbLf, noteLines)
        StatusDetail.Visibility = If(noteLines.Count = 0, Visibility.Collapsed, Visibility.Visible)

        ' One list item per root, built by ToRootItem.
        RootStatusList.ItemsSource = st.Roots.Select(Function(r) ToRootItem(r, st)).ToList()

        StatusInfo.Text =
            $"Dienst:           {If(alive, "läuft", "antwortet nicht")} ({st.State}, Version {st.Version}){vbLf}" &
            $"Dateien im Index: {StatusFormatter.N(st.FilesTotal)}{vbLf}" &
            $"Letzter Fehler:   {If(st.LastError, "-")}{vbLf}" &
            $"Aktualisiert:     {st.UpdatedAt:dd.MM.yyyy HH:mm:ss}"
    End Sub

    ''' <summary>
    ''' Maps one root to its list row: unreachable roots show waiting or error, reachable ones show
    ''' scan progress, pending scan or file count.
    ''' </summary>
    Private Function ToRootItem(r As RootStatus, st As IndexerStatus) As RootStatusItem
        Dim resource = TryFindResource("TextFillColorSecondaryBrush")
        ' If the theme does not provide this brush, the secondary detail brush is Nothing.
        Dim secondary As Brush = If(TypeOf resource Is Brush, CType(resource, Brush), Nothing)
        ' This root is being scanned when the current scan folder lies under its path.
        Dim scanningThis As Boolean = Not String.IsNullOrEmpty(st.ScanFolder) AndAlso PathUtil.IsUnder(st.ScanFolder, r.Path)

        If Not r.Reachable Then
            ' A message starting with "Wird geprueft" marks a check still running and is shown in
            ' amber with the waiting symbol instead of as an error.
            Dim waiting As Boolean = r.Message IsNot Nothing AndAlso r.Message.StartsWith("Wird geprueft")
            Return New RootStatusItem With {
                .Symbol = If(waiting, "…", "✗"),
                .Brush = If(waiting, WaitBrush, ErrorBrush),
                .Path = r.Path, .Detail = If(waiting, "Wird geprüft …", r.Message),
                .DetailBrush = If(waiting, secondary, ErrorBrush)}
        End If

        Dim info As String
        If scanningThis Then
            info = $"Abgleich läuft … {StatusFormatter.N(st.ScanFiles)} Dateien gefunden"
        ElseIf r.FileCount < 0 Then
            info = "Erreichbar · Abgleich steht noch aus"
        Else
            info = $"{StatusFormatter.N(r.FileCount)} Dateien"
            If r.LastScanUtc IsNot Nothing Then info &= $" · letzter Abgleich {r.LastScanUtc.Value.ToLocalTime():dd.MM. HH:mm}"
        End If
        Return New RootStatusItem With {
            .Symbol = "✓", .Brush = OkBrush, .Path = r.Path, .Detail = info,
            .DetailBrush = secondary}
    End Function

    ''' <summary>
    ''' Row model for RootStatusList, filled only by ToRootItem.
    ''' </summary>
    Public Class RootStatusItem
        Public Property Symbol As String
        Public Property Brush As Brush
        Public Property Path As String
        Public Property Detail As String
        Public Property DetailBrush As Brush
    End Class
End Class
