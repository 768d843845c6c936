Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Pfad-Normierung, Vergleichsschlüssel und Übersetzung verbundener
''' Netzlaufwerke in die UNC-Schreibweise.
''' </summary>
Public NotInheritable Class PathUtil


    ''' <summary>Pfad auf einem verbundenen Netzlaufwerk -> UNC-Pfad
    ''' (WNetGetUniversalName). Gelingt das nicht (lokales oder nicht
    ''' verbundenes Laufwerk), bleibt der Pfad unverändert.</summary>
    Public Shared Function ToUncPath(p As String) As String
        If String.IsNullOrWhiteSpace(p) OrElse p.StartsWith("\\") Then Return p
        Dim size = 1024
        Dim buf = Marshal.AllocHGlobal(size)
        Try
            ' If 1024 bytes is too small, the call fails and the path comes back unchanged,
            ' just as for local or unmapped drives.
            If WNetGetUniversalName(p, UNIVERSAL_NAME_INFO_LEVEL, buf, size) <> 0 Then Return p
            ' The structure's string points into this same buffer, so it must be read before
            ' FreeHGlobal.
            Dim info = Marshal.PtrToStructure(Of UNIVERSAL_NAME_INFO)(buf)
            ' "P:\" maps to "\\srv\share" without the trailing separator.
            Return If(String.IsNullOrEmpty(info.lpUniversalName), p, info.lpUniversalName.TrimEnd("\"c))
        Finally
            Marshal.FreeHGlobal(buf)
        End Try
    End Function

#Region "UNC"

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure UNIVERSAL_NAME_INFO
        Public lpUniversalName As String
    End Structure

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetGetUniversalName(lpLocalPath As String, dwInfoLevel As Integer, lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    End Function

    Private Const UNIVERSAL_NAME_INFO_LEVEL As Integer = 1

#End Region

    Private Sub New()
    End Sub

    ''' <summary>Vollständiger Pfad ohne abschließendes Trennzeichen.
    ''' Laufwerkswurzeln (C:\) behalten es, da "C:" etwas anderes bedeutet.</summary>
    Public Shared Function Normalize(p As String) As String
        ' Relative paths resolve against the current directory. Nothing throws because of
        ' Trim.
        Dim f = Path.GetFullPath(p.Trim())
        Dim root = Path.GetPathRoot(f)
        ' "C:\temp\" becomes "C:\temp", while "C:\" stays as is because its length equals the
        ' root.
        If f.Length > If(root?.Length, 0) Then f = f.TrimEnd("\"c, "/"c)
        Return f
    End Function

    ''' <summary>Vergleichsschlüssel eines Pfades (Kleinbuchstaben).</summary>
    Public Shared Function Key(p As String) As String
        ' Only lowercases and does not normalize, so callers should pass normalized paths for
        ' keys to match.
        Return p.ToLowerInvariant()
    End Function

    ''' <summary>Schlüssel eines Verzeichnisses mit abschließendem "\" für
    ''' Präfixvergleiche, damit "P:\sub" nicht "P:\subordner" erfasst.</summary>
    Public Shared Function PrefixKey(folder As String) As String
        Dim k = Key(folder)
        Return If(k.EndsWith("\"), k, k & "\")
    End Function

    ''' <summary>Liegt der Pfad auf einer UNC-Freigabe oder einem verbundenen
    ''' Netzlaufwerk?</summary>
    Public Shared Function IsNetworkPath(p As String) As Boolean
        ' UNC direkt -- spart die Laufwerksabfrage.
        If p.StartsWith("\\") Then Return True
        Try
            Dim wurzel = Path.GetPathRoot(p)
            If String.IsNullOrEmpty(wurzel) Then Return False
            ' Mapped drives report DriveType.Network. Invalid paths throw and fall through to
            ' False.
            Return New DriveInfo(wurzel).DriveType = DriveType.Network
        Catch
            ' Ungültiger Pfad: kein Netzwerkpfad.
            Return False
        End Try
    End Function

    ''' <summary>Ist child gleich parent oder liegt darunter?</summary>
    Public Shared Function IsUnder(child As String, parent As String) As Boolean
        Dim c = Key(child), q = Key(parent)
        ' "P:\sub\x" is under "P:\sub", but "P:\subordner" is not, because of the appended
        ' "\".
        Return c = q OrElse c.StartsWith(PrefixKey(parent))
    End Function

End Class
