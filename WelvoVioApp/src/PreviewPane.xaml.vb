' Shows a preview of the selected search hit in one of several ways: the file itself (image, PDF,
' HTML, or generated HTML for text and office files), a shell preview handler, the indexed text
' from the repository, or a Leaflet map of one hit's or all hits' locations. ShowFile picks a
' starting mode from the extension and index status, and SetMode hands off to the matching loader.
' Every loader re-checks a shared version counter after each await, so a slower, older load cannot
' overwrite a newer one. Web content comes from a virtual host through OnWebResourceRequested,
' which maps request paths to bundled assets, the in-memory page in _pageHtml, or files beside
' _docPath. After each navigation, OnNavigationCompleted marks the search tokens, and NavigateHit
' (buttons or F3) steps through the marks and updates the counter.
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports WelvoVio.Core
Imports WelvoVio.Indexing
Imports Microsoft.Extensions.Logging
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Vorschau-Bereich rechts in der Suche.
''' Der indexierte (ggf. per OCR erkannte) Text oder eine Karte zum Aufnahmeort lässt sich auch
''' ohne Anzeige der Datei aufrufen.
''' Bilder lassen sich per Doppelklick an den Vorschaubereich anpassen.
''' Die Suchbegriffe werden im Text gekennzeichnet. Per Schalter lassen sich alle gefundenen Treffer
''' nacheinander ansteuern.
''' </summary>
Partial Public Class PreviewPane

    ''' <summary>
    ''' Wie die Vorschau tatsächlich dargestellt werden kann.
    ''' </summary>
    Public Enum PreviewMode
        ''' <summary>
        ''' Only shows a message. AllOnMap has no button of its own and is reached only through
        ''' ShowAllOnMap.
        ''' </summary>
        None
        Marked
        Windows
        Text
        Map
        AllOnMap
    End Enum

    ''' <summary>Die Dateien für die Kartenansicht.</summary>
    Public Property MapHits As New List(Of SearchHit)

    ''' <summary>
    ''' Raised from OnWebMessage with the Id of the SearchHit whose pin was clicked on the map page.
    ''' </summary>
    Public Event MapHitSelected As EventHandler(Of Long)

    ''' <summary>Beschränkung für die Leaflet-Kartendarstellung von Dateien.</summary>
    Private Const MaxMapPoints As Integer = 2000

    ''' <summary>
    ''' Origin of every virtual page. OnNavigationStarting cancels navigation anywhere else except
    ''' about:blank, and InitWebAsync filters resource requests on the same prefix.
    ''' </summary>
    Private Const Host As String = "https://fp.welvovio/"

    ''' <summary>
    ''' Built from the plain-text extractor's own extension list, so the preview treats as plain
    ''' text exactly what that extractor handles.
    ''' </summary>
    Private Shared ReadOnly TextExtensions As HashSet(Of String) =
        New HashSet(Of String)(New PlainTextExtractor().Extensions, StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly ImageExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff"}
    Private Shared ReadOnly HtmlExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".htm", ".html", ".xhtml"}
    Private Shared ReadOnly WordExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".docx", ".docm", ".dotx", ".dotm"}
    Private Shared ReadOnly ExcelExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".xlsx", ".xlsm", ".xltx", ".xltm"}
    Private Shared ReadOnly PptExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".pptx", ".pptm", ".ppsx", ".potx"}
    ''' <summary>
    ''' Taken from OpenDocumentPackage, so every OpenDocument format it knows gets the generated
    ''' HTML preview.
    ''' </summary>
    Private Shared ReadOnly OpenDocumentExtensions As HashSet(Of String) =
        New HashSet(Of String)(OpenDocumentPackage.AllExtensions(), StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Hit currently shown, or Nothing after Clear. The open and folder buttons and the deferred
    ''' shell preview all test it before acting.
    ''' </summary>
    Private _hit As SearchHit
    ''' <summary>
    ''' Distinct search terms, compared case-insensitively. They are serialized as a JSON array into
    ''' the marking and PDF find scripts.
    ''' </summary>
    Private _tokens As New List(Of String)
    ' Versionszähler: Jeder Wechsel erhöht ihn, asynchrone Abschnitte prüfen damit nachträglich,
    ' ob sie noch für die aktuelle Datei fortfahren sollen.
    Private _version As Integer
    ''' <summary>
    ''' Only decides which mode button UpdateButtons shows as active.
    ''' </summary>
    Private _mode As PreviewMode
    ''' <summary>
    ''' Served from memory for /page/current.html. ShowHtmlAsync and ShowMapAsync set it just before
    ''' navigating there.
    ''' </summary>
    Private _pageHtml As String = ""
    ''' <summary>
    ''' Directory root for /doc/ requests: only files in this document's folder or below it can be
    ''' served.
    ''' </summary>
    Private _docPath As String
    ''' <summary>
    ''' Selects PDF.js find commands instead of the injected highlight script in
    ''' OnNavigationCompleted and NavigateHit.
    ''' </summary>
    Private _isPdf As Boolean
    ''' <summary>
    ''' When set, marking is skipped after navigation and the hit navigation bar stays hidden.
    ''' </summary>
    Private _isMap As Boolean
    ''' <summary>
    ''' Created on the first shell preview and reused afterwards. ShowOnly and the Unloaded handler
    ''' release its loaded file.
    ''' </summary>
    Private _handlerHost As PreviewHandlerHost

    ''' <summary>
    ''' Connects every button to its action. The closing UpdateButtons call disables the
    ''' file-specific buttons because _hit is still Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler ModeMarked.Click, Sub() SetMode(PreviewMode.Marked)
        AddHandler ModeWindows.Click, Sub() SetMode(PreviewMode.Windows)
        AddHandler ModeText.Click, Sub() SetMode(PreviewMode.Text)
        AddHandler ModeMap.Click, Sub() SetMode(PreviewMode.Map)
        AddHandler NextHitButton.Click, Sub() NavigateHit(1)
        AddHandler PrevHitButton.Click, Sub() NavigateHit(-1)
        AddHandler OpenButton.Click, Sub()
                                         If _hit IsNot Nothing Then ShellHelper.OpenFile(_hit.Path)
                                     End Sub
        AddHandler FolderButton.Click, Sub()
                                           If _hit IsNot Nothing Then ShellHelper.ShowInExplorer(_hit.Path)
                                       End Sub
        ' Releases the preview handler's file when the pane leaves the visual tree.
        AddHandler Me.Unloaded, Sub() _handlerHost?.Unload()
        ' Enabled scrollbars mean the image is at original size, so a double click passes True to
        ' fit it. Disabled scrollbars mean it is fitted, so the click passes False to restore its
        ' size.
        AddHandler ImageScroller.MouseDoubleClick, Sub() SetImageFit(ImageScroller.HorizontalScrollBarVisibility <> ScrollBarVisibility.Disabled)
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Shared by all panes in the process: the environment is created once and every pane awaits
    ''' the same task.
    ''' </summary>
    Private Shared _environment As Task(Of CoreWebView2Environment)
    ''' <summary>
    ''' Per-pane initialization task. Caching it means the WebView setup runs only once.
    ''' </summary>
    Private _webInit As Task

    Private Shared Function GetEnvironment() As Task(Of CoreWebView2Environment)
        ' One environment task per process, shared by all panes, with its user data kept under
        ' LocalApplicationData\WelvoVio\WebView2.
        If _environment Is Nothing Then
            Dim dataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                          "WelvoVio", "WebView2")
            _environment = CoreWebView2Environment.CreateAsync(Nothing, dataFolder, Nothing)
        End If
        Return _environment
    End Function

    ''' <summary>
    ''' Every call returns the same task. Concurrent loaders therefore wait on one initialization,
    ''' and later calls get its finished outcome.
    ''' </summary>
    Private Function EnsureWebAsync() As Task
        If _webInit Is Nothing Then _webInit = InitWebAsync()
        Return _webInit
    End Function

    ''' <summary>
    ''' Binds the control to the shared environment, then configures it. The handlers can only be
    ''' attached once CoreWebView2 exists.
    ''' </summary>
    Private Async Function InitWebAsync() As Task
        Dim env = Await GetEnvironment()
        Await Web.EnsureCoreWebView2Async(env)
        Dim core = Web.CoreWebView2
        ' Developer tools are available only while a debugger is attached.
        core.Settings.AreDevToolsEnabled = Debugger.IsAttached
        core.Settings.IsStatusBarEnabled = False
        core.Settings.IsZoomControlEnabled = True
        core.Settings.AreBrowserAcceleratorKeysEnabled = True
        ' Only requests to the virtual host reach OnWebResourceRequested. Other requests, such as
        ' the map tiles, load normally over the network.
        core.AddWebResourceRequestedFilter("https://fp.welvovio/*", CoreWebView2WebResourceContext.All)
        AddHandler core.WebResourceRequested, AddressOf OnWebResourceRequested
        AddHandler core.NavigationStarting, AddressOf OnNavigationStarting
        ' Setting Handled without supplying a window suppresses every popup or target=_blank
        ' window.
        AddHandler core.NewWindowRequested, Sub(s, e) e.Handled = True
        AddHandler core.NavigationCompleted, AddressOf OnNavigationCompleted
        AddHandler core.WebMessageReceived, AddressOf OnWebMessage
    End Function

    ''' <summary>
    ''' Expects a JSON string such as {"select":42}, posted by the map page's pick function, and
    ''' raises MapHitSelected with 42. Non-string or malformed messages, and messages without
    ''' "select", end up being ignored.
    ''' </summary>
    Private Sub OnWebMessage(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Using doc = JsonDocument.Parse(e.TryGetWebMessageAsString())
                Dim select_ As JsonElement
                If doc.RootElement.TryGetProperty("select", select_) Then _
                    RaiseEvent MapHitSelected(Me, select_.GetInt64())
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Links in a previewed HTML page that point outside the virtual host are cancelled, so the
    ''' pane never leaves its own content.
    ''' </summary>
    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        If Not e.Uri.StartsWith(Host, StringComparison.OrdinalIgnoreCase) AndAlso e.Uri <> "about:blank" Then _
            e.Cancel = True
    End Sub

    ''' <summary>
    ''' Serves three kinds of path: bundled PDF.js/Leaflet assets, the in-memory current page, and
    ''' files beside the shown document. Anything else gets a 404.
    ''' </summary>
    Private Sub OnWebResourceRequested(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
        Try
            Dim requestUri = New Uri(e.Request.Uri)
            ' Unescaping restores names that ShowOwnPreviewAsync escaped, such as spaces or
            ' umlauts, so they match the name on disk.
            Dim requestPath = Uri.UnescapeDataString(requestUri.AbsolutePath)
            Dim env = Web.CoreWebView2.Environment
            Dim body As Stream = Nothing
            Dim mime = "application/octet-stream"
            If requestPath.StartsWith("/pdfjs/", StringComparison.OrdinalIgnoreCase) OrElse
               requestPath.StartsWith("/leaflet/", StringComparison.OrdinalIgnoreCase) Then

                ' The first path segment picks the asset folder. For "/pdfjs/web/viewer.html",
                ' IndexOf("/",1) is 6, so relative is "pdfjs", and Substring(7) below leaves
                ' "web/viewer.html" under Assets\pdfjs.
                Dim relative = requestPath.Substring(1, requestPath.IndexOf("/"c, 1) - 1)
                Dim root = Path.Combine(AppContext.BaseDirectory, "Assets", relative)
                ' GetFullPath resolves any ".." segments. The StartsWith check that follows
                ' answers requests resolving outside the asset folder with 404.
                Dim filePath = Path.GetFullPath(Path.Combine(root, requestPath.Substring(relative.Length + 2).Replace("/"c, "\"c)))
                If filePath.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(filePath) Then
                    body = File.OpenRead(filePath)
                    mime = MimeType(filePath)
                End If
            ElseIf requestPath = "/page/current.html" Then
                ' The same URL serves whatever page was last stored in _pageHtml.
                body = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(_pageHtml))
                mime = "text/html; charset=utf-8"
            ElseIf requestPath.StartsWith("/doc/", StringComparison.OrdinalIgnoreCase) AndAlso _docPath IsNot Nothing Then
                ' Rooting at the document's folder lets /doc/<name> return the document itself and
                ' lets an HTML page's relative images or stylesheets resolve beside it. For
                ' example, "/doc/report.pdf" gives rel "report.pdf".
                Dim root = Path.GetDirectoryName(_docPath)
                Dim rel = requestPath.Substring(5).Replace("/"c, "\"c)
                Dim filePath = Path.GetFullPath(Path.Combine(root, rel))
                If filePath.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(filePath) Then
                    ' The sharing flags let other programs keep writing to, renaming or deleting
                    ' the file while it is streamed.
                    body = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    mime = MimeType(filePath)
                End If
            End If
            ' Unknown paths, missing files and paths outside a root all end here with 404.
            If body Is Nothing Then
                e.Response = env.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
            Else
                ' no-store keeps the WebView from caching, because /page/current.html returns
                ' different content for each load.
                e.Response = env.CreateWebResourceResponse(
                    body, 200, "OK", $"Content-Type: {mime}{vbCrLf}Cache-Control: no-store")
            End If
        Catch ex As Exception
            ' On an exception, e.Response stays unset and only a warning is logged.
            AppHost.Log.LogWarning("Vorschau-Ressource: {Msg}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps extensions case-insensitively to a Content-Type. Anything unlisted is sent as
    ''' application/octet-stream.
    ''' </summary>
    Private Shared Function MimeType(fileName As String) As String
        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".html", ".htm", ".xhtml" : Return "text/html"
            Case ".js", ".mjs" : Return "text/javascript"
            Case ".css" : Return "text/css"
            Case ".json" : Return "application/json"
            Case ".ftl", ".txt" : Return "text/plain; charset=utf-8"
            Case ".svg" : Return "image/svg+xml"
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".wasm" : Return "application/wasm"
            Case ".pdf" : Return "application/pdf"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ' ─── Tastatursteuerung und Aufträge ──────────────────────────────────────

    Private Shared _highlightScript As String

    ''' <summary>
    ''' Reads the embedded "highlight.js" once per process and caches it. OnNavigationCompleted
    ''' calls window.fpHighlight right after injecting it, and NavigateHit uses fpNext, fpPrev and
    ''' fpCount only when they exist.
    ''' </summary>
    Private Shared Function HighlightScript() As String
        If _highlightScript Is Nothing Then
            Using resource = GetType(PreviewPane).Assembly.GetManifestResourceStream("highlight.js"),
                  reader = New StreamReader(resource)
                _highlightScript = reader.ReadToEnd()
            End Using
        End If
        Return _highlightScript
    End Function

    ''' <summary>Tastatursteuerung: F3 springt zum nächsten Treffer, Umschalt+F3 zum vorherigen.</summary>
    Public Sub HandleKey(e As KeyEventArgs)
        ' Shift+F3 passes -1 (previous match) and plain F3 passes 1. Other keys are left unhandled
        ' for the caller.
        If e.Key = Key.F3 Then
            NavigateHit(If(Keyboard.Modifiers.HasFlag(ModifierKeys.Shift), -1, 1))
            e.Handled = True
        End If
    End Sub

    ''' <summary>Zeigt die Vorschau einer Datei an; tokens sind die Suchbegriffe zur Markierung.</summary>
    Public Sub ShowFile(hit As SearchHit, tokens As IEnumerable(Of String))
        ' Mode precedence: own preview first, then a registered shell handler, then indexed text
        ' if indexing succeeded, else None. For example, a .docx gets Marked, while an extension
        ' with only a shell handler gets Windows.
        _hit = hit
        ' Duplicates that differ only in case, such as "Tax" and "tax", collapse into one search
        ' term.
        _tokens = tokens.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        _version += 1
        Dim mode As PreviewMode
        If HasOwnPreview(hit.Extension) Then
            mode = PreviewMode.Marked
        ElseIf PreviewHandlerHost.FindHandler(hit.Extension).HasValue Then
            mode = PreviewMode.Windows
        ElseIf hit.Status = IndexStatus.Ok Then
            mode = PreviewMode.Text
        Else
            mode = PreviewMode.None
        End If
        If hit.OcrUsed AndAlso ImageExtensions.Contains(hit.Extension) Then mode = PreviewMode.Marked
        SetMode(mode)
    End Sub

    ''' <summary>Zeigt alle Dateien auf der Karte an ‒ nur wenn überhaupt welche Aufnahmeorte haben.</summary>
    Public Sub ShowAllOnMap()
        ' Does nothing when no hit has a location, so the map page always has at least one point
        ' to fit its bounds to.
        If MapHits.Any(Function(h) h.HasLocation) Then
            _version += 1
            SetMode(PreviewMode.AllOnMap)
        End If
    End Sub

    ''' <summary>
    ''' Sets _mode directly instead of calling SetMode, so no load starts. The version bump discards
    ''' any load still in progress, and ShowMessage unloads the shell handler.
    ''' </summary>
    Public Sub Clear()
        _hit = Nothing
        _version += 1
        _mode = PreviewMode.None
        ShowMessage("Datei auswählen, um die Vorschau anzuzeigen.")
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Covers plain text, HTML, Word, Excel, PowerPoint, OpenDocument, images and PDF, which are
    ''' the formats ShowOwnPreviewAsync can render itself.
    ''' </summary>
    Private Shared Function HasOwnPreview(ext As String) As Boolean
        Return TextExtensions.Contains(ext) OrElse HtmlExtensions.Contains(ext) OrElse
               WordExtensions.Contains(ext) OrElse ExcelExtensions.Contains(ext) OrElse
               PptExtensions.Contains(ext) OrElse OpenDocumentExtensions.Contains(ext) OrElse
               ImageExtensions.Contains(ext) OrElse ext.Equals(".pdf", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Enables the same modes ShowFile could choose for this hit, so the user can switch between
    ''' them. AndAlso keeps _hit.Extension from being read when there is no hit.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim hasHit = _hit IsNot Nothing
        ModeMarked.IsEnabled = hasHit AndAlso HasOwnPreview(_hit.Extension)
        ModeWindows.IsEnabled = hasHit AndAlso PreviewHandlerHost.FindHandler(_hit.Extension).HasValue
        ModeText.IsEnabled = hasHit AndAlso _hit.Status = IndexStatus.Ok
        ModeMap.Visibility = If(hasHit AndAlso _hit.HasLocation, Visibility.Visible, Visibility.Collapsed)
        ' The active mode's button gets the Info appearance and the others get Secondary.
        ModeMap.Appearance = If(_mode = PreviewMode.Map, Wpf.Ui.Controls.ControlAppearance.Info, Wpf.Ui.Controls.ControlAppearance.Secondary)
        OpenButton.IsEnabled = hasHit
        FolderButton.IsEnabled = hasHit
        ModeMarked.Appearance = If(_mode = PreviewMode.Marked, Wpf.Ui.Controls.ControlAppearance.Info, Wpf.Ui.Controls.ControlAppearance.Secondary)
        ModeWindows.Appearance = If(_mode = PreviewMode.Windows, Wpf.Ui.Controls.ControlAppearance.Info, Wpf.Ui.Controls.ControlAppearance.Secondary)
        ModeText.Appearance = If(_mode = PreviewMode.Text, Wpf.Ui.Controls.ControlAppearance.Info, Wpf.Ui.Controls.ControlAppearance.Secondary)
    End Sub

    ''' <summary>Anpassung des Bildes an den Vorschaubereich bzw. Originalgröße per Doppelklick.</summary>
    Private Sub SetImageFit(fit As Boolean)
        ' Disabled scrollbars make the ScrollViewer give the image only the visible area. Uniform
        ' with DownOnly then shrinks large images to fit but never enlarges small ones.
        Dim scrollBars = If(fit, ScrollBarVisibility.Disabled, ScrollBarVisibility.Auto)
        ImageScroller.HorizontalScrollBarVisibility = scrollBars
        ImageScroller.VerticalScrollBarVisibility = scrollBars
        ImageView.StretchDirection = If(fit, StretchDirection.DownOnly, StretchDirection.Both)
        ImageView.Stretch = If(fit, Stretch.Uniform, Stretch.None)
    End Sub

    ''' <summary>
    ''' Exactly one of the four panels is visible. The hit navigation bar appears only for web
    ''' content that is not a map, and the shell handler is unloaded whenever its container is
    ''' hidden.
    ''' </summary>
    Private Sub ShowOnly(element As UIElement)
        For Each panel As UIElement In {Web, ImageScroller, HandlerContainer, MessagePanel}
            panel.Visibility = If(panel Is element, Visibility.Visible, Visibility.Collapsed)
        Next
        HitNavigation.Visibility = If(element Is Web AndAlso Not _isMap,
                                       Visibility.Visible, Visibility.Collapsed)
        If element IsNot HandlerContainer Then _handlerHost?.Unload()
    End Sub

    ''' <summary>
    ''' Also hides the busy indicator, because a message always ends a load.
    ''' </summary>
    Private Sub ShowMessage(message As String)
        MessageText.Text = message
        Busy.Visibility = Visibility.Collapsed
        ShowOnly(MessagePanel)
    End Sub

    ' ─── Vorschau per Anwendung ──────────────────────────────────────────────

    Private Sub ShowWindowsPreview(hit As SearchHit)
        ' The host control is created once and placed in the container. Later shell previews reuse
        ' it.
        If _handlerHost Is Nothing Then
            _handlerHost = New PreviewHandlerHost()
            HandlerContainer.Content = _handlerHost
        End If
        ShowOnly(HandlerContainer)
        ' Runs at Loaded priority, after the host has been made visible and laid out. The identity
        ' check drops the call if another file was selected meanwhile. On failure, Open returns
        ' the message to show in errorText.
        Dispatcher.BeginInvoke(DispatcherPriority.Loaded, Sub()
                                                              If _hit IsNot hit Then Return
                                                              Dim errorText As String = Nothing
                                                              If Not File.Exists(hit.Path) Then
                                                                  ShowMessage($"Die Datei ist nicht erreichbar:{vbLf}{hit.Path}")
                                                              ElseIf Not _handlerHost.Open(hit.Path, errorText) Then
                                                                  ShowMessage(errorText)
                                                              End If
                                                              Busy.Visibility = Visibility.Collapsed
                                                          End Sub)
    End Sub

    ' ─── Text und Markierung ───

    Private Async Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Failed navigations, the blank page and map pages get no marking.
        If Not e.IsSuccess OrElse Web.Source Is Nothing OrElse
           Web.Source.AbsoluteUri = "about:blank" OrElse _isMap Then Return
        ' Captured before the awaits so the result can be dropped if another file or mode was
        ' loaded in the meantime.
        Dim version = _version
        Try
            ' For example, the terms tax and 2023 become ["tax","2023"], which the scripts receive
            ' as an array literal.
            Dim tokens = JsonSerializer.Serialize(_tokens)
            ' PDF.js waits for its own initialization and, if needed, for the document to load
            ' before dispatching a find with all terms. Its match-count events store the latest
            ' count in window.fpPdfCount for UpdatePdfCounterAsync.
            If _isPdf Then
                Await Web.CoreWebView2.ExecuteScriptAsync(
                    "(async function(terms){const app=window.PDFViewerApplication;if(!app)return;" &
                    "await app.initializedPromise;" &
                    "const run=()=>app.eventBus.dispatch('find',{source:window,type:'',query:terms," &
                    "caseSensitive:false,entireWord:false,highlightAll:true,findPrevious:false,matchDiacritics:false});" &
                    "if(app.pdfDocument){run();}else{app.eventBus.on('documentloaded',()=>setTimeout(run,100),{once:true});}" &
                    "app.eventBus.on('updatefindmatchescount',ev=>{window.fpPdfCount=ev.matchesCount;});" &
                    "app.eventBus.on('updatefindcontrolstate',ev=>{if(ev.matchesCount)window.fpPdfCount=ev.matchesCount;});})(" & tokens & ")")
                ' Ausstehende Trefferzahl asynchron aktualisieren – ohne eine Suche blockiert
                ' zu werden, damit man im Vorschaubild weiterarbeiten kann.
                Await Task.Delay(1500)
                ' PDF.js reports matches asynchronously, so the counter is read after a pause, and
                ' only if this load is still current.
                If version = _version Then Await UpdatePdfCounterAsync()
            Else
                ' Injected after every navigation, because loading a page discards earlier
                ' scripts.
                Await Web.CoreWebView2.ExecuteScriptAsync(HighlightScript())
                Dim count = Await Web.CoreWebView2.ExecuteScriptAsync($"window.fpHighlight({tokens})")
                If version <> _version Then Return
                Dim matches As Integer
                ' The script result is JSON text, so "7" parses to 7 and the counter shows "1 /
                ' 7". A missing or non-numeric result leaves 0 and shows "0 Treffer".
                Integer.TryParse(count, matches)
                HitCounter.Text = If(matches > 0, $"1 / {matches}", "0 Treffer")
            End If
        Catch ex As Exception
            AppHost.Log.LogWarning("Markierung fehlgeschlagen: {Msg}", ex.Message)
        End Try
    End Sub

    ''' <summary>Fragt die Anzahl ggf. noch verarbeiteter Treffer beim PDF.js ab.</summary>
    Private Async Function UpdatePdfCounterAsync() As Task
        ' The result is double-encoded: ExecuteScriptAsync returns JSON of the string produced by
        ' JSON.stringify. Deserializing it as a String yields inner JSON such as
        ' {"current":3,"total":12}, shown as "3 / 12"; a current of 0 is shown as 1. If no count
        ' was stored yet, the inner text is "null" and the counter is cleared.
        Dim json = Await Web.CoreWebView2.ExecuteScriptAsync("JSON.stringify(window.fpPdfCount||null)")
        Try
            Dim raw = JsonSerializer.Deserialize(Of String)(json)
            If raw Is Nothing OrElse raw = "null" Then
                HitCounter.Text = ""
                Return
            End If
            Using doc = JsonDocument.Parse(raw)
                Dim current = doc.RootElement.GetProperty("current").GetInt32()
                Dim total = doc.RootElement.GetProperty("total").GetInt32()
                HitCounter.Text = If(total > 0, $"{Math.Max(1, current)} / {total}", "0 Treffer")
            End Using
        Catch
            ' A count object without current or total, or any other parse error, also clears the
            ' counter.
            HitCounter.Text = ""
        End Try
    End Function

    ''' <summary>
    ''' Acts only while the WebView is initialized and visible. A PDF repeats its find forwards or
    ''' backwards. Other pages call the highlight script's fpNext or fpPrev and then read fpCount.
    ''' </summary>
    Private Async Sub NavigateHit(direction As Integer)
        If Web.CoreWebView2 IsNot Nothing AndAlso Web.Visibility = Visibility.Visible Then
            Try
                If _isPdf Then
                    Dim tokens = JsonSerializer.Serialize(_tokens)
                    Await Web.CoreWebView2.ExecuteScriptAsync(
                        "PDFViewerApplication.eventBus.dispatch('find',{source:window,type:'again',query:" & tokens &
                        ",caseSensitive:false,entireWord:false,highlightAll:true,findPrevious:" &
                        If(direction < 0, "true", "false") & ",matchDiacritics:false})")
                    ' Gives PDF.js a short pause to update its match state before the counter is
                    ' read.
                    Await Task.Delay(150)
                    Await UpdatePdfCounterAsync()
                Else
                    Dim position = Await Web.CoreWebView2.ExecuteScriptAsync(
                        If(direction > 0, "window.fpNext && window.fpNext()", "window.fpPrev && window.fpPrev()"))
                    Dim total = Await Web.CoreWebView2.ExecuteScriptAsync(
                        "window.fpCount ? window.fpCount() : 0")
                    ' Both values are raw JSON results, so numbers appear as plain digits, for
                    ' example "3 / 12". A total of "0" leaves the counter unchanged.
                    If total <> "0" Then HitCounter.Text = $"{position} / {total}"
                End If
            Catch
                ' kein Treffer / Dokument kann sich soeben ändern
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the mode and refreshes the buttons even without a hit. Only AllOnMap may then
    ''' continue without one. Exceptions are handled here because an Async Sub has no caller that
    ''' could await it.
    ''' </summary>
    Private Async Sub SetMode(mode As PreviewMode)
        _mode = mode
        UpdateButtons()
        If _hit Is Nothing AndAlso mode <> PreviewMode.AllOnMap Then Return
        Dim hit = _hit
        ' Every mode change is a new load, so a slower load of the previous mode is dropped.
        _version += 1
        Dim version = _version
        HitCounter.Text = ""
        ' The busy indicator is shown for every load. The Finally below or ShowMessage hides it
        ' again.
        Busy.Visibility = Visibility.Visible
        Try
            Select Case mode
                Case PreviewMode.Marked
                    Await ShowOwnPreviewAsync(hit, version)
                Case PreviewMode.Map
                    Await ShowMapAsync(hit, version)
                Case PreviewMode.AllOnMap
                    Await ShowMapAsync(Nothing, version)
                Case PreviewMode.None
                    ShowMessage(If(hit.Status = IndexStatus.NameOnly,
                                   "Für diesen Dateityp gibt es keine Vorschau. Die Datei wurde nur über ihren Namen indexiert.",
                                   "Für diesen Dateityp gibt es keine Vorschau."))
                Case PreviewMode.Windows
                    ShowWindowsPreview(hit)
                Case PreviewMode.Text
                    ' Loads the stored index text by Id instead of reading the file, so this works
                    ' even when the file itself is unreachable.
                    Dim content = Await AppHost.Repository.GetContentAsync(hit.Id, Nothing)
                    If version <> _version Then Return
                    Await ShowHtmlAsync(PreviewHtml.FromText(content,
                                                               If(hit.OcrUsed, "Per OCR erkannter bzw. indexierter Text", "Indexierter Text")), version)
            End Select
        Catch ex As Exception When version = _version
            AppHost.Log.LogWarning("Vorschau {Path}: {Msg}", hit?.Path, ex.Message)
            ShowMessage("Die Vorschau konnte nicht erstellt werden:" & vbLf & ex.Message)
        Finally
            ' Only the current load hides the indicator, so an older load finishing late cannot
            ' clear the busy state of a newer one.
            If version = _version Then Busy.Visibility = Visibility.Collapsed
        End Try
    End Sub

    ''' <summary>Zeigt die Datei selbst als Vorschau oder erstellt eine eigene HTML-Vorschau.</summary>
    Private Async Function ShowOwnPreviewAsync(hit As SearchHit, version As Integer) As Task
        Dim filePath = hit.Path
        ' The existence check runs on a worker thread because a disconnected network path can
        ' block for a long time.
        Dim exists = Await Task.Run(Function() File.Exists(filePath))
        If version <> _version Then Return
        If Not exists Then
            ShowMessage("Die Datei ist nicht erreichbar (gelöscht, verschoben oder Netzlaufwerk getrennt):" & vbLf & filePath)
            Return
        End If
        Dim extension = hit.Extension
        If ImageExtensions.Contains(extension) Then
            ' Decodes on a worker thread. OnLoad plus Freeze yield a bitmap that is fully read and
            ' can be handed to the UI thread.
            Dim bmp = Await Task.Run(Function()
                                         Dim img = New BitmapImage()
                                         img.BeginInit()
                                         img.CacheOption = BitmapCacheOption.OnLoad
                                         ' Only wider images are decoded smaller; a narrower one keeps its own size.
                                         Using fs = File.OpenRead(filePath)
                                             ' DelayCreation reads only the header to get the
                                             ' width. A 6000-pixel-wide photo is then decoded at
                                             ' 2000 pixels, with the height scaled in proportion.
                                             Dim width = BitmapDecoder.Create(fs, BitmapCreateOptions.DelayCreation, BitmapCacheOption.None).Frames(0).PixelWidth
                                             If width > 2000 Then img.DecodePixelWidth = 2000
                                         End Using
                                         img.UriSource = New Uri(filePath)
                                         img.EndInit()
                                         img.Freeze()
                                         Return img
                                     End Function)
            If version <> _version Then Return
            ImageView.Source = bmp
            SetImageFit(True)
            ShowOnly(ImageScroller)
        ElseIf extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then
            ' Opens the PDF.js viewer with its file parameter pointing at /doc/<name>, which
            ' OnWebResourceRequested serves from the document's folder. The version in the hash
            ' makes every load a distinct URL.
            Await EnsureWebAsync()
            If version <> _version Then Return
            _docPath = filePath
            _isPdf = True
            _isMap = False
            ' The PDF.js viewer needs scripts, so they are switched back on, since HTML previews
            ' turn them off.
            Web.CoreWebView2.Settings.IsScriptEnabled = True
            ShowOnly(Web)
            Web.CoreWebView2.Navigate(
                "https://fp.welvovio/pdfjs/web/viewer.html?file=" +
                Uri.EscapeDataString("/doc/" & Path.GetFileName(filePath)) + "#pagemode=none&zoom=page-width&v=" & version)
        ElseIf HtmlExtensions.Contains(extension) Then
            Await EnsureWebAsync()
            If version <> _version Then Return
            _docPath = filePath
            _isPdf = False
            _isMap = False
            ' The previewed HTML file's own scripts are disabled.
            Web.CoreWebView2.Settings.IsScriptEnabled = False
            ShowOnly(Web)
            Web.CoreWebView2.Navigate(
                "https://fp.welvovio/doc/" + Uri.EscapeDataString(Path.GetFileName(filePath)) & "?v=" & version)
        Else
            ' Marked mode reaches this branch only for the remaining own-preview types, so
            ' anything not matched above is handled as PowerPoint.
            Dim html = Await Task.Run(Function()
                                          If TextExtensions.Contains(extension) Then Return PreviewHtml.FromTextFile(filePath)
                                          If WordExtensions.Contains(extension) Then Return PreviewHtml.FromDocx(filePath)
                                          If ExcelExtensions.Contains(extension) Then Return PreviewHtml.FromXlsx(filePath)
                                          If OpenDocumentExtensions.Contains(extension) Then Return OpenDocumentHtml.FromFile(filePath)
                                          Return PreviewHtml.FromPptx(filePath)
                                      End Function)
            If version <> _version Then Return
            Await ShowHtmlAsync(html, version)
        End If
    End Function

    ''' <summary>
    ''' With a hit, the map centres on it and shows the other located hits as pins. With Nothing
    ''' (AllOnMap), it fits its bounds to all pins.
    ''' </summary>
    Private Async Function ShowMapAsync(hit As SearchHit, version As Integer) As Task
        If hit IsNot Nothing AndAlso Not hit.HasLocation Then
            ShowMessage("Für diese Datei ist kein Aufnahmeort bekannt.")
            Return
        End If
        Await EnsureWebAsync()
        If version <> _version Then Return
        ' The current hit is left out of the pins because it gets its own marker and popup.
        Dim located = MapHits.Where(Function(h) h.HasLocation AndAlso (hit Is Nothing OrElse h.Id <> hit.Id)).ToList()
        ' At most MaxMapPoints pins are sent. Titles are HTML-encoded because the page inserts
        ' them as tooltip HTML and innerHTML.
        Dim pins = located.Take(MaxMapPoints).
            Select(Function(h) New With {.id = h.Id, .lat = h.Latitude.Value, .lon = h.Longitude.Value,
                                         .title = WebUtility.HtmlEncode(h.Name & If(h.PlaceName Is Nothing, "", " – " & h.PlaceName))}).ToList()
        ' Stays the literal null, so the page's cur test fails when there is no single hit.
        Dim current = "null"
        If hit IsNot Nothing Then _
            current = JsonSerializer.Serialize(New With {.lat = hit.Latitude.Value, .lon = hit.Longitude.Value,
                                                         .title = WebUtility.HtmlEncode(hit.Name) &
                                                                  (If(hit.PlaceName Is Nothing, "", "<br>" & WebUtility.HtmlEncode(hit.PlaceName))) &
                                                                  (If(hit.TakenAt.HasValue, "<br>" & hit.TakenAt.Value.ToString("dd.MM.yyyy HH:mm"), ""))})
        ' For example, 3500 located hits produce a note that 2000 of 3500 files are shown.
        Dim note = If(located.Count > MaxMapPoints,
                      $"Es werden {MaxMapPoints:N0} von {located.Count:N0} Dateien gezeigt.", "")
        ' In the page, pins whose coordinates agree to five decimals form one marker. A single pin
        ' selects its file on click, and a group opens a popup listing its files. Each selection
        ' posts {select:id} to OnWebMessage.
        _pageHtml = "<!doctype html><html lang=""de""><head><meta charset=""utf-8"">" &
                    "<link rel=""stylesheet"" href=""/leaflet/leaflet.css"">" &
                    "<script src=""/leaflet/leaflet.js""></script>" &
                    "<style>html,body,#map{height:100%;margin:0}.leaflet-container{font-family:'Segoe UI',sans-serif}" &
                    ".list{max-height:220px;overflow:auto}.list a{display:block;padding:2px 0}" &
                    ".note{background:#fff;padding:4px 8px;border-radius:4px;box-shadow:0 1px 4px rgba(0,0,0,.3)}</style></head><body>" &
                    "<div id=""map""></div><script>const cur=" & current & ";const others=" & JsonSerializer.Serialize(pins) & ";const note=" & JsonSerializer.Serialize(note) & ";" &
                    "L.Icon.Default.imagePath='/leaflet/images/';" &
                    "const pick=id=>window.chrome.webview.postMessage(JSON.stringify({select:id}));" &
                    "const map=L.map('map',{preferCanvas:true});if(cur)map.setView([cur.lat,cur.lon],13);" &
                    "else map.fitBounds(L.latLngBounds(others.map(o=>[o.lat,o.lon])).pad(.1),{maxZoom:15,animate:false});" &
                    "L.tileLayer('https://tile.openstreetmap.org/{z}/{x}/{y}.png',{maxZoom:19," &
                    "attribution:'&copy; OpenStreetMap-Mitwirkende'}).addTo(map);const spots=new Map();others.forEach(o=>{const k=o.lat.toFixed(5)+','+o.lon.toFixed(5);" &
                    "if(spots.has(k))spots.get(k).push(o);else spots.set(k,[o]);});spots.forEach(s=>{" &
                    "const o=s[0];" &
                    "const m=L.circleMarker([o.lat,o.lon],{radius:s.length>1?9:6,color:'#2b5797',weight:2,fillColor:'#3d7bd9',fillOpacity:.6}).addTo(map);" &
                    "if(s.length===1){m.bindTooltip(o.title).on('click',()=>pick(o.id));return;}" &
                    "m.bindTooltip(s.length+' Dateien an diesem Ort').bindPopup(()=>{const d=document.createElement('div');d.className='list';" &
                    "s.forEach(x=>{const a=document.createElement('a');a.href='#';a.innerHTML=x.title;" &
                    "a.onclick=e=>{e.preventDefault();pick(x.id);};d.appendChild(a);});return d;});});" &
                    "if(cur)L.marker([cur.lat,cur.lon]).addTo(map).bindPopup(cur.title).openPopup();" &
                    "if(note){const c=L.control({position:'topright'});c.onAdd=()=>{const d=L.DomUtil.create('div','note');d.textContent=note;return d;};c.addTo(map);}" &
                    "<" & "/script></body></html>"
        ' Set before ShowOnly so the hit navigation bar stays hidden and OnNavigationCompleted
        ' skips marking.
        _isPdf = False
        _isMap = True
        Web.CoreWebView2.Settings.IsScriptEnabled = True
        ShowOnly(Web)
        ' The version query makes each map load a new navigation, even though the page path never
        ' changes.
        Web.CoreWebView2.Navigate("https://fp.welvovio/page/current.html?map=" & version)
    End Function

    ''' <summary>
    ''' Stores the generated page and navigates to /page/current.html, which OnWebResourceRequested
    ''' serves from _pageHtml. The version is checked first, so a stale page never replaces the
    ''' current one.
    ''' </summary>
    Private Async Function ShowHtmlAsync(html As String, version As Integer) As Task
        Await EnsureWebAsync()
        If version <> _version Then Return
        _pageHtml = html
        _isPdf = False
        _isMap = False
        Web.CoreWebView2.Settings.IsScriptEnabled = True
        ShowOnly(Web)
        Web.CoreWebView2.Navigate("https://fp.welvovio/page/current.html?v=" & version)
    End Function

End Class
