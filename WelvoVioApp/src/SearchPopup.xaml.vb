Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Wpf.Ui.Controls
Imports WelvoVio.Licensing
Imports System.Windows.Threading
Imports Forms = System.Windows.Forms

Partial Public Class SearchPopup : Inherits Window

    Public Event SearchSubmitted As EventHandler(Of String)
    Public Event SettingsRequested As EventHandler
    Public Event UpdateRequested As EventHandler

    ' Win32-Attribut für den System-Backdrop des Fensters (DWM).
    Private Const DWMWA_SYSTEMBACKDROP_TYPE As Integer = 38
    Private Const DWMSBT_NONE As Integer = 1

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr,
                                                  attr As Integer,
                                                  ByRef value As Integer,
                                                  size As Integer) As Integer
    End Function

    ''' <summary>
    ''' Stellt sicher, dass das gesamte Popup transparent bleibt.
    ''' Der Backdrop wird explizit per DWMWA_SYSTEMBACKDROP_TYPE=1
    ''' (DWMSBT_NONE) ausgeschaltet und die Client-Fläche fest auf
    ''' transparent gesetzt.
    ''' </summary>
    Private Sub KeepTransparent()
        ' Assigning only on a mismatch keeps the background watcher from firing again on every
        ' call.
        If Not Equals(Background, Brushes.Transparent) Then
            Background = Brushes.Transparent
        End If

        Dim windowHandle = New WindowInteropHelper(Me).Handle
        ' Before SourceInitialized there is no window handle, so only the WPF brush can be
        ' set. The DWM and composition steps wait for the handler on SourceInitialized.
        If windowHandle = IntPtr.Zero Then
            Return
        End If

        Dim backdropType = DWMSBT_NONE
        ' The return code is not checked. The transparent brush and composition background are
        ' still applied whatever DWM returns.
        DwmSetWindowAttribute(windowHandle,
                              DWMWA_SYSTEMBACKDROP_TYPE,
                              backdropType,
                              Marshal.SizeOf(GetType(Integer)))

        Dim source = HwndSource.FromHwnd(windowHandle)
        If source?.CompositionTarget IsNot Nothing Then
            source.CompositionTarget.BackgroundColor = Colors.Transparent
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Das Popup lebt dauerhaft als verstecktes Fenster und soll nie
        ' als MainWindow gelten. Die App endet nur über »Beenden«
        ' (ShutdownMode=OnExplicitShutdown in Application.xaml), nicht
        ' mit dem Schließen irgendeines Fensters.
        If Application.Current?.MainWindow Is Me Then
            Application.Current.MainWindow = Nothing
        End If

        ' Transparenz beim Initialisieren und bei jeder Aktivierung erzwingen.
        AddHandler SourceInitialized, Sub() KeepTransparent()
        AddHandler Activated, Sub() KeepTransparent()
        ' Wird der Hintergrund von außen geändert, wird er nachträglich
        ' wieder auf transparent gesetzt.
        Dim backgroundWatcher = DependencyPropertyDescriptor.FromProperty(System.Windows.Controls.Control.BackgroundProperty, GetType(Window))
        ' Deferred to Background priority so the reset runs after the current property change
        ' has finished. The Equals check in KeepTransparent ends the loop, because the second
        ' notification finds the brush already transparent.
        backgroundWatcher.AddValueChanged(Me, Sub() Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(AddressOf KeepTransparent)))

        AppIcon.Attach(LogoImage)
        AddHandler QueryBox.KeyDown, AddressOf OnQueryKeyDown
        ' Click-away dismiss – das Popup liegt dauerhaft verborgen
        ' und muss wegklappen, sobald wir den Fokus verlieren.
        AddHandler Deactivated, Sub() Hide()
        AddHandler UpdateButton.Click, Sub()
                                           ' Hidden before raising, so the popup is already
                                           ' gone when the handler runs.
                                           Hide()
                                           RaiseEvent UpdateRequested(Me, EventArgs.Empty)
                                       End Sub
        ' BeginInvoke keeps the button changes on the popup's UI thread, whichever thread
        ' raises the event.
        AddHandler AppHost.AvailableUpdateChanged, Sub() Dispatcher.BeginInvoke(New Action(AddressOf ShowUpdateState))
        ' The event reports only later changes, so the current state is applied once here.
        ShowUpdateState()
        AddHandler SettingsButton.Click, Sub()
                                             Hide()
                                             RaiseEvent SettingsRequested(Me, EventArgs.Empty)
                                         End Sub
    End Sub

    ' ------------------------------------------------------------------
    '  Update-Banner
    ' ------------------------------------------------------------------

    Private Sub ShowUpdateState()
        Dim manifest = AppHost.AvailableUpdate
        UpdateButton.Visibility = If(manifest Is Nothing,
                                     Visibility.Collapsed,
                                     Visibility.Visible)
        UpdateButton.ToolTip = If(manifest Is Nothing,
                                  Nothing,
                                  $"WelvoVio {manifest.Version} ist verfügbar – installieren")
    End Sub

    Public Sub ShowCentered()
        If Not Me.IsVisible Then
            ' Showing at opacity 0 gives ActualWidth a laid-out value for the centring below
            ' without a visible flash at the old position.
            Me.Opacity = 0
            Me.Show()
        End If

        ' Screen arbeitet in physischen (Device-)Pixeln, WPF-Maße sind DIPs.
        ' Daher zuerst in DIPs umrechnen, sonst verschiebt sich das Popup
        ' auf HiDPI-Monitoren.
        Dim screen = Forms.Screen.FromPoint(Forms.Cursor.Position)
        Dim dpi = VisualTreeHelper.GetDpi(Me)
        Dim area = screen.WorkingArea

        ' Horizontal mittig, Oberkante im oberen Fünftel des Screens.
        Me.Left = area.Left / dpi.DpiScaleX + (area.Width / dpi.DpiScaleX - Me.ActualWidth) / 2
        Me.Top = area.Top / dpi.DpiScaleY + (area.Height / dpi.DpiScaleY) * 0.2

        KeepTransparent()
        Me.Opacity = 1
        Me.Activate()
        Me.QueryBox.Focus()
        Me.QueryBox.SelectAll()
    End Sub

    Private Sub OnQueryKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                Dim query = Me.QueryBox.Text.Trim()
                ' A blank or whitespace-only query leaves the popup open, but Enter is still
                ' marked handled.
                If query.Length > 0 Then
                    Me.Hide()
                    RaiseEvent SearchSubmitted(Me, query)
                End If
                e.Handled = True

            Case Key.Escape
                Me.Hide()
                e.Handled = True
        End Select
    End Sub

End Class
