Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Partial Public NotInheritable Class LoggedOnUser

    ''' <summary>
    ''' Token des angemeldeten Benutzers: die aktive Konsolensitzung, sonst die erste aktive
    ''' WTS-Sitzung (z. B. Remotedesktop). Nothing, wenn niemand angemeldet ist. Das Ergebnis
    ''' wird RecheckInterval lang zwischengespeichert; bleibt die Sitzung gleich, bleibt auch
    ''' das Token.
    ''' </summary>
    Public Shared Function GetToken() As SafeAccessTokenHandle
        SyncLock Gate
            If DateTime.UtcNow - _checkedUtc < RecheckInterval Then Return _token
            _checkedUtc = DateTime.UtcNow

            Dim handle = IntPtr.Zero
            Dim sessionId As Integer
            Dim consoleId = WTSGetActiveConsoleSessionId()
            If consoleId <> NoSession AndAlso WTSQueryUserToken(consoleId, handle) Then
                sessionId = CInt(consoleId)
            Else
                ' Konsole ohne Benutzer (Anmeldebildschirm): aktive Sitzungen durchgehen
                sessionId = QueryActiveSession(handle)
            End If

            If sessionId = _sessionId AndAlso _token IsNot Nothing Then
                ' Gleiche Sitzung: das bisherige Token bleibt, das neu abgefragte wird geschlossen.
                Call New SafeAccessTokenHandle(handle).Dispose()
                Return _token
            End If
            ' The old token is not disposed here: another thread may still run under it. Its
            ' SafeHandle closes it once it is no longer referenced.
            _sessionId = sessionId
            _token = If(sessionId < 0, Nothing, New SafeAccessTokenHandle(handle))
            Return _token
        End SyncLock
    End Function

    ''' <summary>Erste aktive WTS-Sitzung, deren Benutzer-Token sich abfragen laesst; -1 ohne.</summary>
    Private Shared Function QueryActiveSession(ByRef handle As IntPtr) As Integer
        Dim pInfo = IntPtr.Zero
        Dim count = 0
        If Not WTSEnumerateSessions(IntPtr.Zero, 0, 1, pInfo, count) Then Return -1
        Try
            Dim size = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
            For i = 0 To count - 1
                Dim info = Marshal.PtrToStructure(Of WTS_SESSION_INFO)(pInfo + i * size)
                If info.State = WTSActive AndAlso WTSQueryUserToken(CUInt(info.SessionId), handle) Then
                    Return info.SessionId
                End If
            Next
        Finally
            WTSFreeMemory(pInfo)
        End Try
        handle = IntPtr.Zero
        Return -1
    End Function

End Class
