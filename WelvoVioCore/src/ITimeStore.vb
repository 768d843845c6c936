Imports System

' Persists the daemon's last-seen timestamps across restarts.
Public Interface ITimeStore
    ' Returns last_seen and the last heartbeat's server time. Missing or
    ' unparsable values are returned as Nothing / 0.
    Function Read() As (LastSeen As DateTime?, ServerAt As Long)

    ' Persists both timestamps atomically (all-or-nothing).  Returns True when
    ' durably committed; False on any IO failure, in which case the previously
    ' stored values must remain valid so the caller can retry.
    Function Write(lastSeen As DateTime, serverAt As Long) As Boolean
End Interface
