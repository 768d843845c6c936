' Keeps the last-seen time and the last server time as one protected string of the form
' "unixSeconds|serverSeconds" in a single value under HKLM. Read returns (Nothing, 0) when the key
' or value is missing, cannot be read, or is malformed. Write reports registry errors as False
' instead of throwing.
Imports Microsoft.Win32
Imports WelvoVio.Licensing

''' <summary>Zuletzt gesehene Zeit als ein geschuetzter Wert unter HKLM\SOFTWARE\WelvoVio.</summary>
Public Class RegistryTimeStore
    Implements ITimeStore

    Private Const KeyPath As String = "SOFTWARE\WelvoVio"
    Private Const ValueName As String = "T"

    Public Function Read() As (Date?, Long) Implements ITimeStore.Read
        Try
            Using hive = Registry.LocalMachine.OpenSubKey(KeyPath)
                Dim parts = (If(SecretProtector.Unprotect(TryCast(hive?.GetValue(ValueName), String)), "")).Split("|"c)
                Dim u As Long, b As Long
                ' Both parts must be present and parse as Long; otherwise execution falls through
                ' to the empty result.
                If parts.Length = 2 AndAlso Long.TryParse(parts(0), u) AndAlso Long.TryParse(parts(1), b) Then Return (LicJson.FromUnix(u), b)
            End Using
        Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse
                TypeOf ex Is IO.IOException OrElse TypeOf ex Is ArgumentOutOfRangeException
        End Try
        Return (Nothing, 0L)
    End Function

    Public Function Write(lastSeen As Date, serverAt As Long) As Boolean Implements ITimeStore.Write
        Try
            ' CreateSubKey creates the key if it is missing. Writing under HKLM usually needs
            ' administrator rights, and a denial ends up as False.
            Using hive = Registry.LocalMachine.CreateSubKey(KeyPath)
                hive.SetValue(ValueName, SecretProtector.Protect(LicJson.ToUnix(lastSeen) & "|" & serverAt))
            End Using
            Return True
        Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse
                TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is IO.IOException
            Return False
        End Try
    End Function

End Class
