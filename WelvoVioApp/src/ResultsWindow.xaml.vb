Imports System.Runtime.InteropServices

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports Microsoft.Extensions.Logging
Imports System.Windows.Shell
Imports System.Windows.Threading
Imports WelvoVio.Core
Imports Wpf.Ui.Appearance

''' <summary>
''' Ergebnisfenster: Kopfzeile mit Suchfeld und aufklappbarem Filterbereich
''' (Ort mit stufenlosem Umkreis, Zeitraum), links die sortierbare
''' Trefferliste, rechts die Vorschau samt Karte. Schließen blendet das
''' Fenster nur aus; die letzte Suche bleibt beim Wiederöffnen stehen.
''' </summary>
Partial Public Class ResultsWindow
    Inherits Wpf.Ui.Controls.FluentWindow

    Private _hits As New List(Of SearchHit)
    ' Suchworte für die Hervorhebung in der Vorschau.
    Private _tokens As New List(Of String)
    Private _searchVersion As Integer
    ''' <summary>
    ''' Ticks only while the window is visible, as set up in the IsVisibleChanged handler.
    ''' </summary>
    Private ReadOnly _statusTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3)}

    ' Mehrfach-Drag & Drop: Startpunkt eines möglichen Drag + Auswahl, die
    ' ein Klick auf eine Mehrfachauswahl erst beim Loslassen auf eine
    ' Einzelauswahl reduzieren darf (siehe OnListMouseDown/Up).
    Private _dragStart As Point?
    Private _deferredSelect As ResultItem

    ' Anzeigensortierung: Sortierfeld samt Richtung wird in der Registrierung
    ' gespeichert. Default: Relevanz absteigend = die Treffer-Rangfolge.
    Private Const SortRegKey As String = "Software\WelvoVio"
    Private _sortField As ResultSortField = ResultSortField.Relevance
    Private _sortDescending As Boolean = True

    Public Sub New()
        InitializeComponent()
        SystemThemeWatcher.Watch(Me, Wpf.Ui.Controls.WindowBackdropType.None, True)

        ' The window handle that the DWM call needs exists only from SourceInitialized on.
        AddHandler SourceInitialized, Sub() DisableGlassFrame()
        AddHandler SearchButton.Click, Sub() RunSearch(QueryBox.Text)
        AddHandler UpdateLink.Click,
            Sub()
                If AppHost.AvailableUpdate IsNot Nothing Then
                    CType(Application.Current, Application).ShowUpdate(AppHost.AvailableUpdate)
                End If
            End Sub
        AddHandler AppHost.AvailableUpdateChanged, AddressOf OnAvailableUpdateChanged
        ' AppHost lives longer than this window. Removing the handler on Closed keeps AppHost from
        ' holding on to the window.
        AddHandler Closed, Sub() RemoveHandler AppHost.AvailableUpdateChanged, AddressOf OnAvailableUpdateChanged
        ShowUpdateLine()
        AddHandler QueryBox.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                If e.Key = Key.Enter Then
                    RunSearch(QueryBox.Text)
                    e.Handled = True
                ElseIf e.Key = Key.Down AndAlso ResultsList.Items.Count > 0 Then
                    ' Pfeil nach unten wechselt aus dem Suchfeld direkt in
                    ' die Trefferliste.
                    FocusList()
                    e.Handled = True
                End If
            End Sub

        ' Sortierleiste: Klick sortiert, erneuter Klick auf dasselbe Feld
        ' kehrt die Richtung um.
        LoadSortSetting()
        ' Each button's Tag must be the name of a ResultSortField, because OnSortClick and
        ' UpdateSortBar parse it.
        For Each btn As Button In SortBar.Children.OfType(Of Button)()
            AddHandler btn.Click, AddressOf OnSortClick
        Next
        ' Runs after LoadSortSetting so the stored sort is marked from the start.
        UpdateSortBar()

        ' Filterbereich ein- und ausklappen.
        AddHandler FilterButton.Click,
            Sub()
                FilterPanel.Visibility = If(FilterPanel.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
                ' Aufgeklappt den Ort direkt zum Eintippen anbieten.
                If FilterPanel.Visibility = Visibility.Visible Then PlaceBox.Focus()
            End Sub
        AddHandler ResetFilterButton.Click,
            Sub()
                ' Filter zurücksetzen; steht ein Suchbegriff im Feld, läuft
                ' die Suche gleich ungefiltert neu.
                PlaceBox.Text = ""
                ' 10 matches the XAML default and the fallback in RunSearch.
                RadiusBox.Value = 10
                DateFromBox.SelectedDate = Nothing
                DateToBox.SelectedDate = Nothing
                UpdateFilterButton()
                If QueryBox.Text.Trim().Length > 0 Then RunSearch(QueryBox.Text)
            End Sub
        AddHandler PlaceBox.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                If e.Key = Key.Enter Then
                    RunSearch(QueryBox.Text)
                    e.Handled = True
                End If
            End Sub
        ' Der Filter-Knopf spiegelt, ob irgendein Filterfeld gefüllt ist.
        AddHandler DateFromBox.SelectedDateChanged, Sub() UpdateFilterButton()
        ' RadiusBox is not watched because the radius alone does not count as a filter.
        AddHandler DateToBox.SelectedDateChanged, Sub() UpdateFilterButton()
        AddHandler PlaceBox.TextChanged, Sub() UpdateFilterButton()
        AddHandler AllOnMapButton.Click, Sub() Preview.ShowAllOnMap()

        ' Ein Treffer, der auf der Vorschaukarte angeklickt wird, wird in der
        ' Liste ausgewählt.
        AddHandler Preview.MapHitSelected,
            Sub(s As Object, id As Long)
                ' ItemsSource is Nothing until ShowHits has run, and then no target is found.
                Dim items = TryCast(ResultsList.ItemsSource, List(Of ResultItem))
                Dim target = If(items Is Nothing, Nothing, items.FirstOrDefault(Function(x) x.Hit.Id = id))
                If target IsNot Nothing Then
                    ' War der Treffer schon ausgewählt, löst SelectionChanged
                    ' nicht aus - die Vorschau dann selbst neu zeigen.
                    Dim wasSelected As Boolean = (ResultsList.SelectedItem Is target)
                    ResultsList.SelectedItem = target
                    ResultsList.ScrollIntoView(target)
                    If wasSelected Then Preview.ShowFile(target.Hit, _tokens)
                End If
            End Sub

        AddHandler SettingsButton.Click, Sub() CType(Application.Current, Application).ShowSettings()

        AddHandler ResultsList.SelectionChanged, AddressOf OnSelectionChanged

        ' Doppelklick öffnet den ausgewählten Treffer.
        AddHandler ResultsList.MouseDoubleClick,
            Sub(s As Object, e As MouseButtonEventArgs)
                If TypeOf e.OriginalSource Is DependencyObject AndAlso SelectedItem() IsNot Nothing Then OpenSelected()
            End Sub
        ' Enter öffnet, Strg+C kopiert die ausgewählten Dateien.
        AddHandler ResultsList.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                If e.Key = Key.Enter Then
                    OpenSelected()
                    e.Handled = True
                ElseIf e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                    CopyFilesToClipboard()
                    e.Handled = True
                End If
            End Sub
        AddHandler MenuOpen.Click, Sub() OpenSelected()
        AddHandler MenuFolder.Click,
            Sub()
                Dim it = SelectedItem()
                If it IsNot Nothing Then ShellHelper.ShowInExplorer(it.Hit.Path)
            End Sub
        AddHandler MenuCopyFile.Click, Sub() CopyFilesToClipboard()
        AddHandler MenuCopyPath.Click,
            Sub()
                Dim paths = SelectedItemsInOrder().Select(Function(i) i.Hit.Path).ToList()
                If paths.Count > 0 Then Clipboard.SetText(String.Join(vbCrLf, paths))
            End Sub
        ' Auswahl aus der Liste ziehen übergibt die Dateien als Dateiliste.
        ' Ein Klick auf einen Eintrag einer Mehrfachauswahl reduziert die
        ' Auswahl erst beim Loslassen, damit die ganze Auswahl gezogen
        ' werden kann.
        AddHandler ResultsList.PreviewMouseLeftButtonDown, AddressOf OnListMouseDown
        AddHandler ResultsList.PreviewMouseMove, AddressOf OnListMouseMove
        AddHandler ResultsList.PreviewMouseLeftButtonUp, AddressOf OnListMouseUp

        ' Tasten zuerst an die Vorschau; Esc blendet das Fenster aus,
        ' Strg+F springt ins Suchfeld.
        AddHandler PreviewKeyDown,
            Sub(s As Object, e As KeyEventArgs)
                Preview.HandleKey(e)
                If e.Key = Key.Escape Then Hide()
                If e.Key = Key.F AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                    QueryBox.Focus()
                    QueryBox.SelectAll()
                    e.Handled = True
                End If
            End Sub

        ' Das Fenster lebt so lange wie die Anwendung; Schließen blendet es nur aus.
        AddHandler Closing, Sub(s As Object, e As System.ComponentModel.CancelEventArgs)
                                e.Cancel = True
                                Hide()
                            End Sub

        ' Status nur aktualisieren, solange das Fenster sichtbar ist.
        AddHandler _statusTimer.Tick, Async Sub() Await UpdateStatusAsync()
        AddHandler IsVisibleChanged,
            Sub()
                If IsVisible Then
                    _statusTimer.Start()
                Else
                    _statusTimer.Stop()
                End If
            End Sub
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeMargins
        Public Left As Integer
        Public Right As Integer
        Public Top As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmExtendFrameIntoClientArea(hwnd As IntPtr, ByRef margins As NativeMargins) As Integer
    End Function

    ''' <summary>
    ''' Schaltet den Glasrahmen des WindowChrome ab und setzt die
    ''' DWM-Rahmenerweiterung in den Client-Bereich auf null.
    ''' </summary>
    Private Sub DisableGlassFrame()
        Dim chrome = WindowChrome.GetWindowChrome(Me)
        If chrome Is Nothing Then Exit Sub
        ' WindowChrome is a Freezable and the attached instance may be frozen or shared, so a
        ' modified copy is set instead of changing it in place.
        Dim newChrome = CType(chrome.Clone(), WindowChrome)
        newChrome.GlassFrameThickness = New Thickness(0)
        WindowChrome.SetWindowChrome(Me, newChrome)
        ' All-zero margins mean the frame is not extended into the client area.
        Dim m As New NativeMargins
        DwmExtendFrameIntoClientArea(New WindowInteropHelper(Me).Handle, m)
    End Sub

    ''' <summary>
    ''' Zeigt das Fenster, holt es aus der Minimierung nach vorn und setzt
    ''' den Fokus ins Suchfeld.
    ''' </summary>
    Public Sub ShowAndActivate()
        If Not IsVisible Then Show()
        If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
        ' Topmost kurz setzen, damit das Fenster sicher in den Vordergrund kommt.
        Activate()
        Topmost = True
        Topmost = False
        QueryBox.Focus()
        ' Refreshes the status at once instead of waiting up to three seconds for the first tick.
        UpdateStatusAsync()
    End Sub

    ''' <summary>
    ''' Das ausgewählte Trefferelement (für die Aktions-Buttons und das Kontextmenü).
    ''' </summary>
    Private Function SelectedItem() As ResultItem
        Return TryCast(ResultsList.SelectedItem, ResultItem)
    End Function

    ''' <summary>
    ''' Aktuelle Mehrfachauswahl in Listenreihenfolge statt in der
    ''' Klick-Reihenfolge.
    ''' </summary>
    Private Function SelectedItemsInOrder() As List(Of ResultItem)
        Dim selected = ResultsList.SelectedItems.OfType(Of ResultItem)().ToList()
        Dim ordered = TryCast(ResultsList.ItemsSource, List(Of ResultItem))
        ' With fewer than two items the order cannot differ. Example: clicking the third row and
        ' then the first returns them as first, third.
        If ordered Is Nothing OrElse selected.Count < 2 Then Return selected
        Dim sel As New HashSet(Of ResultItem)(selected)
        Return (From i In ordered Where sel.Contains(i)).ToList()
    End Function

    ''' <summary>
    ''' Pfade der aktuell ausgewählten Einträge, die noch auf der Platte liegen.
    ''' Leeres Ergebnis mit erklärendem Hinweis, wenn zwar eine Auswahl besteht,
    ''' die Dateien aber fehlen oder nicht erreichbar sind.
    ''' </summary>
    Private Function ExistingSelectedPaths() As List(Of String)
        ' File.Exists also returns false for paths it cannot access, so unreachable network files
        ' drop out here just like deleted ones.
        Dim paths = SelectedItemsInOrder().Select(Function(i) i.Hit.Path).Where(Function(p) IO.File.Exists(p)).ToList()
        ' With no selection at all, the empty list comes back silently. The message is only for a
        ' selection whose files are all gone.
        If paths.Count = 0 AndAlso ResultsList.SelectedItems.Count > 0 Then
            ' Keine einzige ausgewählte Datei ist mehr vorhanden.
            CountText.Text = "Die markierte Datei ist nicht (mehr) vorhanden oder nicht erreichbar."
        End If
        Return paths
    End Function

    ''' <summary>
    ''' Das Trefferelement unter dem Auslöser eines Ereignisses.
    ''' Liefert Nothing bei leerer Fläche.
    ''' </summary>
    Private Function ItemAt(source As Object) As ResultItem
        Dim d = TryCast(source, DependencyObject)
        If d Is Nothing Then Return Nothing
        ' Walks up from the clicked element to its ListBoxItem. Empty space or the scrollbar
        ' yields Nothing.
        Dim lbi = TryCast(ItemsControl.ContainerFromElement(ResultsList, d), ListBoxItem)
        Return TryCast(lbi?.DataContext, ResultItem)
    End Function

    Private Sub OnListMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Both are reset on every press, so state from an earlier gesture can never start a drag
        ' or collapse the selection.
        _dragStart = Nothing
        _deferredSelect = Nothing
        Dim item = ItemAt(e.OriginalSource)
        ' A press outside any item arms nothing.
        If item Is Nothing Then Exit Sub
        _dragStart = e.GetPosition(ResultsList)
        ' Einfacher Klick auf einen Eintrag einer Mehrfachauswahl: Auswahl
        ' erst beim Loslassen reduzieren, damit ein Drag die ganze Auswahl
        ' mitnimmt. Strg-/Shift-Klicks und Doppelklicks bleiben unberührt.
        If e.ClickCount = 1 AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso
           ResultsList.SelectedItems.Count > 1 AndAlso ResultsList.SelectedItems.Contains(item) Then
            _deferredSelect = item
            ' Marking the press as handled keeps the ListBox from collapsing the multi-selection
            ' on press. OnListMouseUp does that instead if no drag started.
            e.Handled = True
        End If
    End Sub

    Private Sub OnListMouseUp(sender As Object, e As MouseButtonEventArgs)
        If _deferredSelect IsNot Nothing Then
            ' This is reached only for a plain click on an already selected item of a
            ' multi-selection that did not turn into a drag. Afterwards just that item stays
            ' selected.
            ResultsList.SelectedItems.Clear()
            ResultsList.SelectedItem = _deferredSelect
        End If
        _deferredSelect = Nothing
        _dragStart = Nothing
    End Sub

    Private Sub OnListMouseMove(sender As Object, e As MouseEventArgs)
        If _dragStart Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Exit Sub
        Dim delta = e.GetPosition(ResultsList) - _dragStart.Value
        ' The drag starts only once the pointer has moved at least the system drag distance on one
        ' axis. Smaller jitter stays a click.
        If Math.Abs(delta.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
           Math.Abs(delta.Y) < SystemParameters.MinimumVerticalDragDistance Then Exit Sub
        ' Disarmed before the drag so one press starts at most one drag. The pending single
        ' selection from the press is dropped as well.
        _dragStart = Nothing
        ' Mit dem Drag bleibt die Mehrfachauswahl erhalten.
        _deferredSelect = Nothing

        Dim paths = ExistingSelectedPaths()
        If paths.Count = 0 Then Exit Sub

        Dim data As New DataObject()
        data.SetData(DataFormats.FileDrop, paths.ToArray())
        Try
            ' DoDragDrop blockiert bis zum Drop.
            DragDrop.DoDragDrop(ResultsList, data, DragDropEffects.Copy)
        Catch ex As Exception
            AppHost.Log.LogWarning("Ziehen fehlgeschlagen: {Msg}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Kopiert die aktuelle Auswahl wie im Explorer als Dateiliste in die
    ''' Zwischenablage.
    ''' </summary>
    Private Sub CopyFilesToClipboard()
        Dim paths = ExistingSelectedPaths()
        If paths.Count = 0 Then Exit Sub
        ' SetFileDropList takes a StringCollection, not a list or an array.
        Dim list As New Collections.Specialized.StringCollection()
        list.AddRange(paths.ToArray())
        Try
            Clipboard.SetFileDropList(list)
            CountText.Text = If(paths.Count = 1, "Datei in die Zwischenablage kopiert.",
                $"{paths.Count} Dateien in die Zwischenablage kopiert.")
        Catch ex As Exception
            ' Kein Dialog - nur protokollieren und in der Zählzeile melden.
            AppHost.Log.LogWarning("Zwischenablage: {Msg}", ex.Message)
            CountText.Text = "Zwischenablage ist gerade belegt - bitte erneut versuchen."
        End Try
    End Sub

    ''' <summary>Öffnet den ausgewählten Treffer mit dem Standardprogramm.</summary>
    Private Sub OpenSelected()
        Dim item = SelectedItem()
        If item IsNot Nothing Then ShellHelper.OpenFile(item.Hit.Path)
    End Sub

    ''' <summary>
    ''' Setzt den Fokus in die Trefferliste. Ist noch nichts markiert, wird der
    ''' erste Treffer ausgewählt; eine bestehende Auswahl bleibt stehen.
    ''' </summary>
    Private Sub FocusList()
        ' Callers only get here with at least one item, so index 0 exists.
        If ResultsList.SelectedIndex < 0 Then ResultsList.SelectedIndex = 0
        ' UpdateLayout stellt sicher, dass das ListBoxItem schon erzeugt ist,
        ' bevor es fokussiert wird.
        ResultsList.UpdateLayout()
        ' The container may still be Nothing, for example under virtualization. In that case the
        ' focus stays where it was.
        TryCast(ResultsList.ItemContainerGenerator.ContainerFromIndex(ResultsList.SelectedIndex), ListBoxItem)?.Focus()
    End Sub

    ''' <summary>Ob irgendein Filter aktiv ist (Ort, oder auch nur ein Datum -
    ''' der Abstand allein ändert kein Ergebnis).</summary>
    Private Function FilterActive() As Boolean
        Return PlaceBox.Text.Trim().Length > 0 OrElse
               DateFromBox.SelectedDate IsNot Nothing OrElse DateToBox.SelectedDate IsNot Nothing
    End Function

    ''' <summary>Hebt den Filter-Knopf hervor, sobald ein Filter gesetzt ist.</summary>
    Private Sub UpdateFilterButton()
        FilterButton.Appearance = If(FilterActive(), Wpf.Ui.Controls.ControlAppearance.Info, Wpf.Ui.Controls.ControlAppearance.Secondary)
    End Sub

    Private Sub OnAvailableUpdateChanged(sender As Object, e As EventArgs)
        ' Ereignis kommt aus der Prüfung im Hintergrund; Oberfläche auf ihren
        ' eigenen Thread zurückholen.
        Dispatcher.BeginInvoke(New Action(AddressOf ShowUpdateLine))
    End Sub

    Private Sub ShowUpdateLine()
        Dim upd = AppHost.AvailableUpdate
        UpdateLine.Visibility = If(upd Is Nothing, Visibility.Collapsed, Visibility.Visible)
        If upd IsNot Nothing Then
            UpdateLinkText.Text = $"⬇ WelvoVio {upd.Version} ist verfügbar – jetzt installieren"
            UpdateLine.ToolTip = "Zeigt, was neu ist, und installiert das Update nach Rückfrage (Administratorrechte nötig)"
        End If
    End Sub


    ''' <summary>Zeigt die Treffer gemäß aktueller Sortierung an.</summary>
    Private Sub ShowHits()
        If ResultsList Is Nothing Then Exit Sub
        ' Aktuellen Treffer merken, damit die Auswahl das Umsortieren überlebt.
        Dim prevId = SelectedItem()?.Hit.Id
        ' Sorting changes only the display. _hits keeps the order delivered by the search.
        Dim ordered = ResultSorter.Sort(_hits, _sortField, _sortDescending)
        ' Every call builds new ResultItem objects. The previous selection therefore cannot be
        ' found by reference and is matched by Hit.Id below.
        Dim items = (From h In ordered Select New ResultItem(h)).ToList()
        ResultsList.ItemsSource = items
        ' Treffer mit Ortsangabe für die Karte der Vorschau.
        Preview.MapHits = (From h In _hits Where h.HasLocation).ToList()
        ' Der Knopf zeigt, wie viele Treffer auf der Karte liegen; ohne
        ' lokalisierte Treffer bleibt er ausgeblendet.
        AllOnMapButton.Content = $"Alle auf Karte ({Preview.MapHits.Count:N0})"
        AllOnMapButton.Visibility = If(Preview.MapHits.Count > 0,
            Visibility.Visible, Visibility.Collapsed)
        ' prevId is Nothing when nothing was selected. A hit missing from the new list leaves the
        ' selection empty.
        If prevId IsNot Nothing Then
            Dim keep = items.FirstOrDefault(Function(x) x.Hit.Id = prevId.Value)
            If keep IsNot Nothing Then
                ResultsList.SelectedItem = keep
                ResultsList.ScrollIntoView(keep)
            End If
        End If
    End Sub

    ''' <summary>Klick auf einen Sortier-Button: Eine neue Spalte sortiert in ihrer
    ''' Standardrichtung, dieselbe Spalte erneut kehrt die Richtung um. Relevanz
    ''' hat keine Umkehrung - ein erneuter Klick bewirkt nichts.</summary>
    Private Sub OnSortClick(sender As Object, e As RoutedEventArgs)
        Dim field As ResultSortField
        ' A button whose Tag names no ResultSortField is ignored.
        If Not [Enum].TryParse(CStr(CType(sender, Button).Tag), field) Then Exit Sub
        If field = _sortField Then
            If field = ResultSortField.Relevance Then Exit Sub
            _sortDescending = Not _sortDescending
        Else
            _sortField = field
            ' Only the first "=" assigns and the rest is a comparison. Relevance therefore always
            ' starts descending, and every other field takes ResultSorter.DefaultDescending.
            _sortDescending = field = ResultSortField.Relevance OrElse ResultSorter.DefaultDescending(field)
        End If
        UpdateSortBar()
        SaveSortSetting()
        ShowHits()
    End Sub

    ''' <summary>Markiert die aktive Spalte und hängt einen Richtungsmarker an.</summary>
    Private Sub UpdateSortBar()
        For Each btn As Button In SortBar.Children.OfType(Of Button)()
            Dim field As ResultSortField
            [Enum].TryParse(CStr(btn.Tag), field)
            ' Strips the marker added by an earlier call so arrows never pile up. Example: "Datei
            ' ▼" becomes "Datei" before the new marker is appended.
            Dim label = CStr(btn.Content).TrimEnd(" "c, "▲"c, "▼"c)
            Dim active = (field = _sortField)
            btn.Content = If(active AndAlso field <> ResultSortField.Relevance,
                label & If(_sortDescending, " ▼", " ▲"), label)
            btn.FontWeight = If(active, FontWeights.SemiBold, FontWeights.Normal)
            btn.SetResourceReference(Control.ForegroundProperty,
                If(active, "AccentTextFillColorPrimaryBrush", "TextFillColorSecondaryBrush"))
        Next
    End Sub

    Private Sub LoadSortSetting()
        ' Enum.TryParse nimmt auch Zahlen an - IsDefined schließt unbekannte
        ' Werte aus; dann bleibt die Vorgabe (Relevanz).
        Try
            ' A missing key yields Nothing, so the default sort stays.
            Using key = Registry.CurrentUser.OpenSubKey(SortRegKey)
                Dim v As String = TryCast(key?.GetValue("ResultSort"), String)
                If String.IsNullOrEmpty(v) Then Exit Sub
                Dim p = v.Split(","c)
                Dim field As ResultSortField
                If [Enum].TryParse(p(0), field) AndAlso [Enum].IsDefined(field) Then
                    _sortField = field
                    ' A missing direction, or any value other than "asc", means descending.
                    ' Example: "Name,asc" sorts by name ascending, while "Size" alone sorts by
                    ' size descending.
                    _sortDescending = p.Length < 2 OrElse p(1) <> "asc"
                End If
            End Using
        Catch ex As Exception
            ' Die gespeicherte Sortierung ist bloßer Komfort - ein Lesefehler
            ' wird nur protokolliert.
            AppHost.Log.LogWarning("Sortierung nicht lesbar: {Msg}", ex.Message)
        End Try
    End Sub

    Private Sub SaveSortSetting()
        Try
            Using key = Registry.CurrentUser.CreateSubKey(SortRegKey)
                ' Stored as "Field,direction", e.g. "Date,desc", which is the format
                ' LoadSortSetting reads.
                key.SetValue("ResultSort", $"{_sortField},{If(_sortDescending, "desc", "asc")}")
            End Using
        Catch ex As Exception
            ' Das Speichern ist reiner Komfort; Fehler werden nur protokolliert.
            AppHost.Log.LogWarning("Sortierung nicht speicherbar: {Msg}", ex.Message)
        End Try
    End Sub

    Private Sub OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item = SelectedItem()
        If item Is Nothing Then
            Preview.Clear()
            Exit Sub
        End If
        Preview.ShowFile(item.Hit, _tokens)
    End Sub

    ''' <summary>Startet eine Suche. Ein Versionszähler sorgt dafür, dass ein
    ''' später eintreffendes älteres Ergebnis nie eine neuere Suche überschreibt.</summary>
    Public Async Sub RunSearch(query As String)
        If query Is Nothing Then query = ""
        query = query.Trim()
        ' Suchfeld an eine von außen übergebene Anfrage angleichen.
        If QueryBox.Text <> query Then QueryBox.Text = query

        ' A place or date filter alone is enough to search with empty text. With neither, the
        ' previous hits stay.
        If query.Length = 0 AndAlso Not FilterActive() Then Exit Sub

        ' Lizenzprüfung: Ohne Lizenz wird nicht gesucht; alte Treffer und
        ' Vorschau werden geleert und der Lizenzdialog gezeigt.
        Dim lic = AppHost.License.Evaluate()
        If Not lic.CanSearch Then
            ' Raising the counter here also voids any search still awaiting geocoding or the
            ' index, so it cannot refill the list just cleared for the licence dialog.
            _searchVersion += 1
            _hits = New List(Of SearchHit)()
            ShowHits()
            Preview.Clear()
            CountText.Text = LicenseGuard.Describe(lic) & "."
            CType(Application.Current, Application).ShowLicense()
            Exit Sub
        End If

        If Not AppHost.DatabaseAvailable Then
            CountText.Text = "Datenbank nicht erreichbar - bitte Einstellungen prüfen."
            Exit Sub
        End If

        ' The version is taken before the first Await. Every later step compares it with
        ' _searchVersion, so only the search started last may change the list, the count line or
        ' the filter hint.
        Dim version = _searchVersion + 1
        _searchVersion = version
        CountText.Text = "Suche läuft ..."

        Dim sw = Stopwatch.StartNew()
        Try
            Dim request = New SearchQuery() With {
                .Text = query,
                .Limit = AppHost.Config.MaxResults,
                .RadiusKm = If(RadiusBox.Value, 10),
                .DateFrom = DateFromBox.SelectedDate,
                .DateTo = DateToBox.SelectedDate
            }

            Dim place = PlaceBox.Text.Trim()
            If place.Length > 0 Then
                ' Ort über die Geokodierung auflösen.
                Dim loc = Await AppHost.Geo.FindPlacesAsync(place, 1)
                ' A newer search or a licence reset began while the place was being resolved, so
                ' this run drops its result without touching the window.
                If version <> _searchVersion Then Exit Sub
                ' An unresolved place ends the search, and the previous hits remain listed.
                If loc.Count = 0 Then
                    CountText.Text = $"Ort »{place}« nicht gefunden."
                    FilterInfo.Text = "Tipp: Ortsname wie »Hamburg«, bei Mehrdeutigkeit mit Land »Paris, Frankreich«."
                    Exit Sub
                End If
                request.Center = loc(0).Place
                ' "0.#" prints at most one decimal: 10 becomes "10" and 12.5 becomes "12.5", with
                ' the decimal sign set by the culture. A missing date leaves its side of the range
                ' blank.
                FilterInfo.Text = $"Umkreis {request.RadiusKm:0.#} km um {loc(0).DisplayName}" &
                    If(request.DateFrom IsNot Nothing OrElse request.DateTo IsNot Nothing,
                       $" · Zeitraum {request.DateFrom:dd.MM.yyyy} – {request.DateTo:dd.MM.yyyy}", "")
            Else
                FilterInfo.Text = ""
            End If

            Dim hits = Await AppHost.Search.SearchAsync(request)
            If version <> _searchVersion Then Exit Sub   ' zwischenzeitlich neu getippt
            _hits = hits
            ' Suchworte für die Hervorhebung in der Vorschau.
            _tokens = QueryParser.Parse(query).SelectMany(Function(t) t.Tokens).ToList()
            ShowHits()
            ' Reaching the limit exactly counts as capped, since more hits may exist. Example:
            ' MaxResults 500 and 500 hits gives "500 Treffer (Limit 500 erreicht) in … ms".
            Dim cap = If(hits.Count >= AppHost.Config.MaxResults, $" (Limit {AppHost.Config.MaxResults} erreicht)", "")
            ' The elapsed time includes the geocoding of the place.
            CountText.Text = If(hits.Count = 0, "Keine Treffer.", $"{hits.Count} Treffer{cap} in {sw.ElapsedMilliseconds} ms")
            If hits.Count > 0 Then
                ' Den ersten Treffer auswählen.
                ResultsList.SelectedIndex = 0
            Else
                Preview.Clear()
            End If
        Catch ex As Exception
            AppHost.Log.LogError(ex, "Suche fehlgeschlagen: {Query}", query)
            If version = _searchVersion Then CountText.Text = "Suche fehlgeschlagen: " & ex.Message
        End Try
    End Sub

    ''' <summary>Aktualisiert die Statusanzeige mit dem Stand des Indexierungsdienstes.</summary>
    Private Async Function UpdateStatusAsync() As Task
        If Not AppHost.DatabaseAvailable Then
            StatusText.Text = "Datenbank nicht erreichbar"
            Exit Function
        End If
        Try
            Dim s = Await AppHost.Repository.ReadStatusAsync()
            ' Hat der Dienst seit über 30 Sekunden nichts gemeldet, gilt er
            ' als ausgefallen.
            Dim age = DateTime.Now - s.UpdatedAt
            Dim svc = If(age.TotalSeconds > 30, "Indexierungsdienst antwortet nicht", $"Dienst: {s.State}")
            Dim queue = If(s.QueueLength > 0, $" · {s.QueueLength} Dateien in Warteschlange", "")
            ' N0 adds the group separators of the current culture.
            StatusText.Text = $"{s.FilesTotal:N0} Dateien im Index · {svc}{queue}"
        Catch ex As Exception
            StatusText.Text = "Status nicht verfügbar: " & ex.Message
        End Try
    End Function
End Class
