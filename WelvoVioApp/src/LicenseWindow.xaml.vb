' Shows the licence state that LicenseGuard reports and lets the user activate with an ID, start a
' trial, renew, import a licence file or prepare an order e-mail. Activation, trial and renewal
' all go through RunAsync, which records privacy consent, locks the action panel while the
' operation runs, then redraws through ShowState. ShowState reads a fresh Evaluate result, sets
' texts, colours and which buttons are visible, and ends with UpdateButtons. UpdateButtons enables
' the operation buttons only while the privacy box is ticked.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports WelvoVio.Core
Imports WelvoVio.Licensing
Imports Microsoft.Extensions.Logging
Imports Microsoft.Win32
Imports Wpf.Ui.Appearance
Imports Wpf.Ui.Controls
Imports InputKey = System.Windows.Input.Key
Imports KeyEventArgs = System.Windows.Input.KeyEventArgs

''' <summary>
''' Verwaltet die Lizenz.
''' </summary>
Partial Public Class LicenseWindow

    ''' <summary>
    ''' Shared guard from AppHost; every state read and licence operation in this window goes
    ''' through it.
    ''' </summary>
    Private ReadOnly _guard As LicenseGuard = AppHost.License

    Public Sub New()
        InitializeComponent()
        SystemThemeWatcher.Watch(Me, WindowBackdropType.Mica, True)

        PrivacyBlock.Text = _guard.Provider.PrivacyText()
        ' Consent stored on an earlier run leaves the box ticked and disabled, so this window
        ' cannot withdraw it.
        Dim accepted As Boolean = _guard.Load().PrivacyAt.HasValue
        PrivacyCheck.IsChecked = accepted
        PrivacyCheck.IsEnabled = Not accepted

        AddHandler PrivacyCheck.Checked, AddressOf UpdateButtons
        AddHandler PrivacyCheck.Unchecked, AddressOf UpdateButtons
        AddHandler IdBox.TextChanged, AddressOf UpdateButtons

        AddHandler ActivateButton.Click, Async Sub() Await RunAsync(Function() _guard.ActivateAsync(IdBox.Text))
        ' Enter uses the same rule as the button: it does nothing unless consent is ticked and the
        ' ID is not blank.
        AddHandler IdBox.KeyDown, Async Sub(s, e)
                                      If e.Key = InputKey.Enter AndAlso ActivateButton.IsEnabled Then
                                          Await RunAsync(Function() _guard.ActivateAsync(IdBox.Text))
                                      End If
                                  End Sub
        AddHandler TrialButton.Click, Async Sub() Await RunAsync(Function() _guard.StartTrialAsync())
        AddHandler RefreshButton.Click, Async Sub() Await RunAsync(Function() _guard.RefreshAsync())
        AddHandler ImportButton.Click, Sub() ImportFile()
        AddHandler OrderButton.Click, Sub() Order()
        AddHandler CloseButton.Click, Sub() Close()

        ' The order button stays hidden when the provider has no e-mail address, or only
        ' whitespace.
        OrderButton.Visibility = If(String.IsNullOrWhiteSpace(_guard.Provider.Email),
                                    System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
        ShowState()
    End Sub

    Private Sub ShowState()
        Dim status = _guard.Evaluate()
        StateText.Text = LicenseGuard.Describe(status)
        ' Colour priority: a status that cannot index is critical even if the trial expired; an
        ' expired trial that can still index gets the caution colour; anything else uses the
        ' normal text colour.
        StateText.SetResourceReference(System.Windows.Controls.Control.ForegroundProperty,
            If(Not status.CanIndex, "SystemFillColorCriticalBrush",
               If(status.State = LicenseState.TrialExpired, "SystemFillColorCautionBrush",
                  "TextFillColorPrimaryBrush")))

        Dim name = _guard.CustomerName()
        ' A missing customer name clears and collapses the line instead of showing the prefix
        ' alone.
        NameText.Text = If(name Is Nothing, "", "Lizenziert für " & name)
        NameText.Visibility = If(name Is Nothing, Visibility.Collapsed, Visibility.Visible)

        OrderButton.ToolTip = $"Öffnet eine vorbereitete E-Mail an {_guard.Provider.Email}. Gesendet wird erst, wenn Sie dort auf Senden klicken."
        ' A trial is offered only while no licence state exists at all.
        TrialButton.Visibility = If(status.State = LicenseState.None, Visibility.Visible, Visibility.Collapsed)
        ' Renew is offered when a licence ID is stored or the state is ClockTampered.
        RefreshButton.Visibility = If(_guard.HasLicenseId() OrElse status.State = LicenseState.ClockTampered,
                                      Visibility.Visible, Visibility.Collapsed)

        ' Close is highlighted only when searching is allowed.
        CloseButton.Appearance = If(status.CanSearch, ControlAppearance.Primary, ControlAppearance.Secondary)
        CloseHint.Text = If(status.CanSearch,
                            "WelvoVio ist einsatzbereit. Sie können dieses Fenster schließen.",
                            "Ohne gültige Lizenz bzw. Testphase sucht und indexiert WelvoVio nicht.")
        UpdateButtons()
    End Sub

    Private Sub UpdateButtons()
        ' An indeterminate (Nothing) check state counts as not agreed.
        Dim agreed As Boolean = PrivacyCheck.IsChecked.GetValueOrDefault()
        ' Whitespace-only IDs are rejected, e.g. "  " trims to length 0.
        ActivateButton.IsEnabled = agreed AndAlso IdBox.Text.Trim().Length > 0
        TrialButton.IsEnabled = agreed
        RefreshButton.IsEnabled = agreed
    End Sub

    Private Sub ShowMessage(text As String, isError As Boolean)
        MessageText.Text = text
        MessageText.SetResourceReference(System.Windows.Controls.Control.ForegroundProperty,
                                         If(isError, "SystemFillColorCriticalBrush", "SystemFillColorSuccessBrush"))
        MessageText.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Bereitet die Bestell-E-Mail vor und überlässt das Absenden dem
    ''' Mailprogramm des Nutzers. Die Anwendung schickt nie selbst Mail.
    ''' </summary>
    Private Sub Order()
        Dim mail = _guard.CreateOrder(AppHost.CurrentVersion)
        Try
            ' UseShellExecute hands the mailto URI to the registered mail handler; Process.Start
            ' may return Nothing, hence the null-conditional Dispose.
            Dim psi As New ProcessStartInfo(mail.MailtoUri()) With {.UseShellExecute = True}
            Process.Start(psi)?.Dispose()
            ShowMessage($"Die E-Mail an {mail.Address} wurde in Ihrem E-Mail-Programm vorbereitet. Bitte ergänzen und dort absenden.", False)
        Catch ex As Win32Exception
            AppHost.Log.LogWarning("Bestellung: {Msg}", ex.Message)
            Try
                Clipboard.SetText(mail.Subject & vbCrLf & vbCrLf & mail.Body)
                ShowMessage($"Es ist kein E-Mail-Programm eingerichtet. Der Text liegt in der Zwischenablage, bitte senden Sie ihn an {mail.Address}.", True)
            Catch cx As COMException
                ShowMessage($"Es ist kein E-Mail-Programm eingerichtet. Bitte schreiben Sie an {mail.Address}.", True)
            End Try
        End Try
    End Sub

    ''' <summary>Führt eine Lizenz-Operation aus und zeigt das Ergebnis.</summary>
    Private Async Function RunAsync(work As Func(Of Task(Of LicenseStatus))) As Task
        Dim failure As String = Nothing
        Actions.IsEnabled = False
        Busy.Visibility = Visibility.Visible
        Try
            ' Consent is saved before every operation, then the box is locked so it cannot be
            ' unticked afterwards.
            If PrivacyCheck.IsChecked.GetValueOrDefault() Then _guard.AcceptPrivacy()
            PrivacyCheck.IsEnabled = False
            ' The returned status is not used; ShowState re-evaluates the state itself.
            Await work()
        Catch ex As Exception When TypeOf ex Is PortalException OrElse
                                    TypeOf ex Is InvalidOperationException OrElse
                                    TypeOf ex Is IOException OrElse
                                    TypeOf ex Is UnauthorizedAccessException OrElse
                                    TypeOf ex Is ArgumentException
            ' Only the listed exception types become a user message; any other exception
            ' propagates out of the Async Sub handler.
            failure = ex.Message
            AppHost.Log.LogWarning("Lizenz: {Msg}", ex.Message)
        Finally
            ' Runs on success and failure alike, so the panel never stays disabled.
            Actions.IsEnabled = True
            Busy.Visibility = Visibility.Collapsed
        End Try

        ' Redraws before the message so the visible state matches the outcome either way.
        ShowState()
        If failure Is Nothing Then
            ' Clearing the ID also disables Activate through the TextChanged handler.
            IdBox.Text = ""
            ShowMessage("Erledigt. " & LicenseGuard.Describe(_guard.Evaluate()) & ".", False)
            If _guard.Evaluate().CanSearch Then CloseButton.Focus()
        Else
            ShowMessage(failure, True)
        End If
    End Function

    Private Sub ImportFile()
        Dim dialog As New OpenFileDialog() With {
            .Title = "Lizenzdatei auswählen",
            .Filter = "WelvoVio-Lizenz (*.fplic)|*.fplic"
        }
        ' A cancelled dialog leaves the message and state unchanged.
        If Not dialog.ShowDialog(Me) Then Return

        Try
            ' Import returns the confirmation text that is shown.
            ShowMessage(_guard.Import(dialog.FileName), False)
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse
                                    TypeOf ex Is IOException OrElse
                                    TypeOf ex Is UnauthorizedAccessException OrElse
                                    TypeOf ex Is ArgumentException
            ShowMessage(ex.Message, True)
        End Try
        ' Refreshed after both success and failure.
        ShowState()
    End Sub

End Class
