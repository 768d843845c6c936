' Wraps Windows shell calls that look up a file type's display name and large icon from an
' extension alone, and launches files or Explorer windows. Each lookup passes the shell a made-up
' name, "x" plus the extension, together with the use-file-attributes flag, so no real file needs
' to exist. Results are cached per extension for the life of the process. Launch failures show a
' warning box instead of propagating. A separate helper turns byte counts into short text with
' binary units.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Hilfsfunktionen für die Shell-Integration: Icons, Typnamen und das
''' Öffnen von Dateien/Ordnern mit den Windows-Standardprogrammen.
''' </summary>
Public NotInheritable Class ShellHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sequential Unicode layout with fixed 260- and 80-character buffers matches the native
    ''' wide-character record, so Marshal.SizeOf yields the size SHGetFileInfo expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    Private Const SHGFI_ICON As UInteger = &H100
    Private Const SHGFI_LARGEICON As UInteger = &H0
    Private Const SHGFI_TYPENAME As UInteger = &H400
    ''' <summary>
    ''' With this flag the shell answers from the name and the attributes passed in, without opening
    ''' anything on disk.
    ''' </summary>
    Private Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10
    Private Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Keys compare case-insensitively, so ".PDF" and ".pdf" share one entry, and entries are never
    ''' removed.
    ''' </summary>
    Private Shared ReadOnly IconCache As New Dictionary(Of String, System.Windows.Media.ImageSource)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly TypeCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Ermittelt den lokalisierten Typnamen einer Endung über die Shell.</summary>
    Public Shared Function GetTypeName(extension As String) As String
        ' An empty or Nothing extension becomes ".", so the queried name is "x.", which is a file
        ' without an extension.
        Dim ext = If(String.IsNullOrEmpty(extension), ".", extension)
        Dim cached As String = Nothing
        If TypeCache.TryGetValue(ext, cached) Then Return cached

        Dim info As New SHFILEINFO()
        ' For ".pdf" the shell is asked about "x.pdf". The return value is not checked, so
        ' whatever szTypeName holds afterwards is cached and returned.
        SHGetFileInfo("x" & ext, FILE_ATTRIBUTE_NORMAL, info, CUInt(Marshal.SizeOf(info)), SHGFI_TYPENAME Or SHGFI_USEFILEATTRIBUTES)
        TypeCache(ext) = info.szTypeName
        Return info.szTypeName
    End Function

    ''' <summary>Liefert das Shell-Symbol einer Endung als WPF-Bild.</summary>
    Public Shared Function GetIcon(extension As String) As ImageSource
        Dim ext = If(String.IsNullOrEmpty(extension), ".", extension)
        Dim cached As ImageSource = Nothing
        If IconCache.TryGetValue(ext, cached) Then Return cached

        Dim info As New SHFILEINFO()
        SHGetFileInfo("x" & ext, FILE_ATTRIBUTE_NORMAL, info, CUInt(Marshal.SizeOf(info)), SHGFI_ICON Or SHGFI_LARGEICON Or SHGFI_USEFILEATTRIBUTES)
        Dim icon As ImageSource = Nothing
        ' When no handle comes back, Nothing is cached, so later calls for that extension return
        ' Nothing without asking the shell again.
        If info.hIcon <> IntPtr.Zero Then
            ' The icon is copied into a frozen bitmap, so the native handle can be released at once.
            icon = Interop.Imaging.CreateBitmapSourceFromHIcon(info.hIcon, Int32Rect.Empty, Imaging.BitmapSizeOptions.FromEmptyOptions())
            ' Frozen WPF images can also be shared across threads, which suits a shared cache.
            icon.Freeze()
            DestroyIcon(info.hIcon)
        End If
        IconCache(ext) = icon
        Return icon
    End Function

    ''' <summary>Startet die Datei mit dem Windows-Standardprogramm.</summary>
    Public Shared Sub OpenFile(path As String)
        Try
            ' UseShellExecute lets the operating system pick the program associated with the path,
            ' whether it is a document, a folder or a URL.
            Dim psi As New ProcessStartInfo(path) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As System.Exception
            System.Windows.MessageBox.Show("Die Datei konnte nicht geöffnet werden:" & vbCrLf & path & vbCrLf & vbCrLf & ex.Message,
                            "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>Öffnet den Explorer und markiert die Datei.</summary>
    Public Shared Sub ShowInExplorer(path As String)
        Try
            ' For an existing file Explorer opens its folder with that file selected; otherwise
            ' only the parent directory is opened. Quotes keep paths with spaces as one argument.
            If File.Exists(path) Then
                Process.Start("explorer.exe", $"/select,""{path}""")
            Else
                Process.Start("explorer.exe", $"""{System.IO.Path.GetDirectoryName(path)}""")
            End If
        Catch ex As System.Exception
            System.Windows.MessageBox.Show(ex.Message, "WelvoVio", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>Lesbare Größenangabe (1,5 MB, …).</summary>
    Public Shared Function FormatSize(bytes As Long) As String
        ' Thresholds are powers of 1024. For example, 1,572,864 bytes is below 1,073,741,824, so
        ' the MB branch applies: 1,572,864 / 1024 / 1024 = 1.5, printed as "1,5 MB" under German
        ' culture. Negative values fall into this first branch.
        If bytes < 1024 Then Return $"{bytes} B"
        If bytes < 1048576 Then Return $"{bytes / 1024.0:0.#} KB"
        If bytes < 1073741824 Then Return $"{bytes / 1024.0 / 1024.0:0.#} MB"
        Return $"{bytes / 1024.0 / 1024.0 / 1024.0:0.##} GB"
    End Function

End Class
