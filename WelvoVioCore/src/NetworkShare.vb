' Connects to and disconnects from network shares through the Windows networking API in mpr.dll,
' without mapping a drive letter. SplitUnc breaks a \\server\share path into its segments.
' ServerName and ShareRoot take the server and the share root from those segments, and the share
' root is the form Connect and Disconnect expect. Connect returns the raw Win32 result. ErrorText
' turns such a code into a message, with fixed German text for the three codes declared above.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Verbindungsaufbau zu geschützten Freigaben über die Bordmittel
''' (WNetAddConnection2). Fehlermeldungen sind MessageBox-fertig.
''' </summary>
Public NotInheritable Class NetworkShare

    ''' <summary>Zugriff verweigert.</summary>
    Public Const ERROR_ACCESS_DENIED As Integer = 5
    ''' <summary>Für den Server besteht bereits eine Verbindung mit anderen
    ''' Anmeldedaten.</summary>
    Public Const ERROR_SESSION_CREDENTIAL_CONFLICT As Integer = 1219
    ''' <summary>Benutzername oder Passwort falsch.</summary>
    Public Const ERROR_LOGON_FAILURE As Integer = 1326

    ''' <summary>
    ''' The sequential Unicode layout makes the string fields marshal as wide-character pointers,
    ''' matching the native structure. For that reason the field order must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NETRESOURCE
        ''' <summary>
        ''' Connect sets only dwType and lpRemoteName; every other field stays zero or Nothing.
        ''' </summary>
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    Private Const RESOURCETYPE_DISK As Integer = &H1
    ''' <summary>
    ''' A temporary connection is not remembered for later logons.
    ''' </summary>
    Private Const CONNECT_TEMPORARY As Integer = &H4

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetAddConnection2(
        ByRef lpNetResource As NETRESOURCE, lpPassword As String,
        lpUserName As String, dwFlags As Integer) As Integer
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetCancelConnection2(
        lpName As String, dwFlags As Integer, fForce As Boolean) As Integer
    End Function

    Private Sub New()
    End Sub

    ''' <summary>Server-Komponente: \\Server\Freigabe\Pfad -> Server.
    ''' Nothing bei lokalen Pfaden.</summary>
    Public Shared Function ServerName(uncPath As String) As String
        Dim t = SplitUnc(uncPath)
        Return If(t Is Nothing, Nothing, t(0))
    End Function

    ''' <summary>\\Server\Freigabe-Teil des Pfades. Nothing bei
    ''' lokalen Pfaden.</summary>
    Public Shared Function ShareRoot(uncPath As String) As String
        Dim t = SplitUnc(uncPath)
        ' A share root needs both a server and a share, so \\srv on its own yields Nothing.
        If t Is Nothing OrElse t.Length < 2 Then Return Nothing
        Return "\\" & t(0) & "\" & t(1)
    End Function

    Private Shared Function SplitUnc(p As String) As String()
        ' Paths that do not start with two backslashes, such as C:\data, are treated as local and
        ' give Nothing.
        If String.IsNullOrWhiteSpace(p) OrElse Not p.StartsWith("\\") Then Return Nothing
        ' Both slash kinds act as separators and empty segments are dropped. For example,
        ' \\srv\share\dir\f.txt gives srv, share, dir and f.txt, so ShareRoot returns \\srv\share.
        Dim t = p.Substring(2).Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        Return If(t.Length = 0, Nothing, t)
    End Function

    ''' <summary>Verbindung herstellen (temporär, ohne Laufwerksbuchstaben).
    ''' Rückgabe: 0 bei Erfolg, sonst Win32-Fehlercode.</summary>
    Public Shared Function Connect(shareRootPath As String, userName As String, password As String) As Integer
        Dim nr As New NETRESOURCE()
        nr.dwType = RESOURCETYPE_DISK
        nr.lpRemoteName = shareRootPath
        ' A blank user name is passed as Nothing, so Windows uses the credentials of the current
        ' user context.
        Return WNetAddConnection2(
            nr, password, If(String.IsNullOrWhiteSpace(userName), Nothing, userName), CONNECT_TEMPORARY)
    End Function

    Public Shared Sub Disconnect(shareRootPath As String)
        Try
            ' Flags 0 leaves the user profile untouched, and force True drops the connection even
            ' when files are open. The returned code is ignored.
            WNetCancelConnection2(shareRootPath, 0, True)
        Catch
            ' Nicht vorhanden/nicht getrennt: egal
        End Try
    End Sub

    ''' <summary>Win32-Fehlercode als erklärender Text.</summary>
    Public Shared Function ErrorText(code As Integer) As String
        Select Case code
            Case ERROR_ACCESS_DENIED : Return "Zugriff verweigert"
            Case ERROR_SESSION_CREDENTIAL_CONFLICT : Return "Es besteht bereits eine Verbindung mit anderen Anmeldedaten"
            Case ERROR_LOGON_FAILURE : Return "Benutzername oder Passwort falsch"
            Case Else
                ' Any other code gets the system message text followed by its number, so code 53
                ' gives that text plus (Fehler 53).
                Return New System.ComponentModel.Win32Exception(code).Message & " (Fehler " & code & ")"
        End Select
    End Function

End Class
