' Builds the Windows Forms notification-area icon and its context menu. Each menu click, a left
' click on the icon, and a balloon click are turned into plain events. The class carries out none
' of the actions itself, so the owner must handle the events. The icon is visible from
' construction until Dispose.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Forms

''' <summary>
''' Tray-Symbol von WelvoVio. Ein Klick mit der linken Maustaste löst die
''' Suche aus, das Kontextmenü bietet weitere Aktionen.
''' </summary>
Public Class TrayIcon
    Implements IDisposable

    Private ReadOnly _icon As NotifyIcon

    Public Event SearchRequested As EventHandler
    Public Event ResultsRequested As EventHandler
    Public Event SettingsRequested As EventHandler
    Public Event WizardRequested As EventHandler
    Public Event ExitRequested As EventHandler
    Public Event LicenseRequested As EventHandler
    Public Event UpdateRequested As EventHandler
    Public Event BalloonClicked As EventHandler

    Public Sub New()
        Dim menu As New ContextMenuStrip()
        Dim searchItem = menu.Items.Add("Suchen...")
        ' Bold marks "Suchen..." as the default action, the same one a left click on the icon
        ' triggers.
        searchItem.Font = New Drawing.Font(searchItem.Font, Drawing.FontStyle.Bold)
        AddHandler searchItem.Click, Sub() RaiseEvent SearchRequested(Me, EventArgs.Empty)
        AddHandler menu.Items.Add("Ergebnisfenster").Click, Sub() RaiseEvent ResultsRequested(Me, EventArgs.Empty)
        AddHandler menu.Items.Add("Einstellungen").Click, Sub() RaiseEvent SettingsRequested(Me, EventArgs.Empty)
        AddHandler menu.Items.Add("Ordner hinzufügen (Assistent)...").Click, Sub() RaiseEvent WizardRequested(Me, EventArgs.Empty)
        AddHandler menu.Items.Add("Lizenz").Click, Sub() RaiseEvent LicenseRequested(Me, EventArgs.Empty)
        AddHandler menu.Items.Add("Nach Updates suchen").Click, Sub() RaiseEvent UpdateRequested(Me, EventArgs.Empty)
        menu.Items.Add(New ToolStripSeparator())
        AddHandler menu.Items.Add("Beenden").Click, Sub() RaiseEvent ExitRequested(Me, EventArgs.Empty)

        ' Setting Visible here puts the icon in the tray as soon as the object is constructed.
        _icon = New NotifyIcon() With {
            .Icon = LoadIcon(SystemInformation.SmallIconSize),
            .Text = "WelvoVio",
            .ContextMenuStrip = menu,
            .Visible = True
        }
        AddHandler _icon.BalloonTipClicked, Sub() RaiseEvent BalloonClicked(Me, EventArgs.Empty)
        ' Right clicks are left to the context menu; only the left button raises SearchRequested.
        AddHandler _icon.MouseClick, Sub(s As Object, e As MouseEventArgs)
                                         If e.Button = MouseButtons.Left Then RaiseEvent SearchRequested(Me, EventArgs.Empty)
                                     End Sub
    End Sub

    ''' <summary>Liefert das Anwendungssymbol in der gewünschten Größe.</summary>
    Public Shared Function LoadIcon(size As Drawing.Size) As Drawing.Icon
        ' When the resource lookup returns Nothing, the icon associated with the running
        ' executable is used instead.
        Dim info = System.Windows.Application.GetResourceStream(New Uri("pack://application:,,,/Assets/welvovio.ico"))
        If info Is Nothing Then
            Return Drawing.Icon.ExtractAssociatedIcon(Environment.ProcessPath)
        End If
        Using info.Stream
            Return New Drawing.Icon(info.Stream, size)
        End Using
    End Function

    Public Sub SetTooltip(text As String)
        ' Longer text is cut to its first 127 characters, the limit the tray tooltip accepts.
        _icon.Text = If(text.Length > 127, text.Substring(0, 127), text)
    End Sub

    Public Sub ShowBalloon(title As String, text As String, icon As ToolTipIcon)
        ' The balloon is requested for 5000 ms, and clicking it raises BalloonClicked through the
        ' handler added in the constructor.
        _icon.ShowBalloonTip(5000, title, text, icon)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Hiding the icon before disposing removes it from the tray right away rather than leaving
        ' a stale symbol behind.
        _icon.Visible = False
        _icon.Dispose()
    End Sub

End Class
