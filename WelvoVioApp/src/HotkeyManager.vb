' Registers one system-wide key combination on a hidden message-only window and raises Pressed
' when Windows delivers WM_HOTKEY for it. Register parses text such as "Ctrl+Alt+Space" with
' TryParse into modifier flags and a WPF Key, converts the key to a virtual-key code, and
' registers it under the single HotkeyId. Each instance holds at most one registration, because
' Register always clears the previous one first. Format builds the parseable text from WPF
' modifiers, while ToDisplayText only germanises it for display. Dispose releases both the
' registration and the window.
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports System.Windows.Interop

''' <summary>
''' Globaler Hotkey via RegisterHotKey. Ein nachtraeglich verstecktes Fenster
''' kann keinen Hotkey selbst registrieren (WM_HOTKEY geht an das Besitzer-
''' fenster, das unsichtbar keine Nachricht abholt); daher nutzt der Manager
''' ein eigenes Message-Only-Hilfsfenster.
''' </summary>
Public Class HotkeyManager
    Implements IDisposable

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As UInteger, vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    Private Const WM_HOTKEY As Integer = &H312
    ''' <summary>
    ''' The same id is passed to RegisterHotKey and UnregisterHotKey and compared with wParam in
    ''' WndProc, so all three must agree.
    ''' </summary>
    Private Const HotkeyId As Integer = &HB001
    Private Const MOD_ALT As UInteger = &H1
    Private Const MOD_CONTROL As UInteger = &H2
    Private Const MOD_SHIFT As UInteger = &H4
    Private Const MOD_WIN As UInteger = &H8
    ''' <summary>
    ''' Always ORed into the modifiers, so holding the combination down raises Pressed once instead
    ''' of on every auto-repeat.
    ''' </summary>
    Private Const MOD_NOREPEAT As UInteger = &H4000

    Private ReadOnly _source As HwndSource
    Private _registered As Boolean

    Public Event Pressed As EventHandler

    Public Sub New()
        ' HWND_MESSAGE as parent with zero size and style gives a window that is never shown but
        ' still receives posted messages, so hotkey delivery does not depend on any visible
        ' window.
        Dim p As New HwndSourceParameters("WelvoVioHotkey") With {
            .Width = 0, .Height = 0, .WindowStyle = 0,
            .ParentWindow = New IntPtr(-3)    ' HWND_MESSAGE: Message-Only-Fenster
        }
        _source = New HwndSource(p)
        _source.AddHook(AddressOf WndProc)
    End Sub

    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr,
            lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' For WM_HOTKEY, wParam carries the id given at registration; messages with other ids pass
        ' through unhandled.
        If msg = WM_HOTKEY AndAlso wParam.ToInt32() = HotkeyId Then
            RaiseEvent Pressed(Me, EventArgs.Empty)
            handled = True
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>Registriert den Hotkey; Fehlertext bei Fehlschlag (z. B. bereits belegt).</summary>
    Public Function Register(text As String, ByRef errorText As String) As Boolean
        ' Clearing first means a failed call leaves no hotkey active at all, not the previous one.
        Unregister()
        Dim mods As UInteger
        Dim hotkey As Key
        If Not TryParse(text, mods, hotkey) Then
            errorText = "ungueltiges Format"
            Return False
        End If
        Dim vk = CUInt(KeyInterop.VirtualKeyFromKey(hotkey))
        ' Any false return is reported with the same message, whatever the underlying Win32 error.
        If Not RegisterHotKey(_source.Handle, HotkeyId, mods Or MOD_NOREPEAT, vk) Then
            errorText = "bereits von einem anderen Programm belegt"
            Return False
        End If
        _registered = True
        Return True
    End Function

    Public Sub Unregister()
        If _registered Then
            UnregisterHotKey(_source.Handle, HotkeyId)
            _registered = False
        End If
    End Sub

    ''' <summary>Parst z. B. "Ctrl+Alt+Leertaste" in Modifier und Taste.</summary>
    Public Shared Function TryParse(text As String, ByRef mods As UInteger, ByRef key As Key) As Boolean
        mods = 0
        key = 0
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' Empty segments are dropped, so "Ctrl+" yields one part and fails the count check. Every
        ' part except the last must be a modifier, which means "+" itself can never be the key.
        Dim parts = text.Split("+"c).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToList()
        If parts.Count < 2 Then Return False
        For Each part In parts.Take(parts.Count - 1)
            Select Case part.ToLowerInvariant()
                Case "ctrl", "strg", "control" : mods = mods Or MOD_CONTROL
                Case "alt" : mods = mods Or MOD_ALT
                Case "shift", "umschalt" : mods = mods Or MOD_SHIFT
                Case "win", "windows" : mods = mods Or MOD_WIN
                Case Else : Return False
            End Select
        Next
        Dim keyPart = parts.Last()
        ' Space is matched by hand so that the German token from ToDisplayText parses back; every
        ' other key name goes through KeyConverter.
        If keyPart.ToLowerInvariant() = "space" OrElse keyPart.ToLowerInvariant() = "leertaste" Then
            key = Key.Space
        Else
            Try
                key = CType(New KeyConverter().ConvertFromInvariantString(keyPart), Key)
            Catch
                Return False
            End Try
        End If
        ' At least one modifier is required, so a bare key such as "+A" or "Space" is rejected
        ' even if it converts.
        Return key <> Key.None AndAlso mods <> 0
    End Function

    ''' <summary>Baut aus Modifiern und Taste die Textdarstellung ("Ctrl+Alt+Space").</summary>
    Public Shared Function Format(modifiers As ModifierKeys, key As Key) As String
        Dim parts As New List(Of String)
        If modifiers.HasFlag(ModifierKeys.Control) Then parts.Add("Ctrl")
        If modifiers.HasFlag(ModifierKeys.Alt) Then parts.Add("Alt")
        If modifiers.HasFlag(ModifierKeys.Shift) Then parts.Add("Shift")
        If modifiers.HasFlag(ModifierKeys.Windows) Then parts.Add("Win")
        ' Writing "Space" explicitly keeps the output parseable by TryParse and translatable by
        ' ToDisplayText.
        parts.Add(If(key = Key.Space, "Space", New KeyConverter().ConvertToInvariantString(key)))
        Return String.Join("+", parts)
    End Function

    ''' <summary>Nur fuer die Anzeige eingedeutscht; alle anderen Teile bleiben unveraendert.</summary>
    Public Shared Function ToDisplayText(text As String) As String
        If text Is Nothing Then Return ""
        ' Tokens are only trimmed otherwise, so "Alt" and "Win" stay as given. The German words
        ' produced here are all accepted again by TryParse.
        Return String.Join("+", text.Split("+"c).Select(Function(p)
                                                            Select Case p.Trim().ToLowerInvariant()
                                                                Case "ctrl", "control" : Return "Strg"
                                                                Case "shift" : Return "Umschalt"
                                                                Case "space" : Return "Leertaste"
                                                                Case Else : Return p.Trim()
                                                            End Select
                                                        End Function))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unregister runs before the source is disposed, because it needs the window handle.
        Unregister()
        _source.Dispose()
    End Sub
End Class
