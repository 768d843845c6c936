' Defines the settings model that ConfigStore reads and writes as JSON. Every property has a
' default, so a file with missing keys still deserializes to usable values. FindCredential,
' ActiveRoots and ActiveExclusions turn the raw lists into matched or normalized working values,
' and IsFallback marks a config that ConfigStore built because it read no usable file.
Imports System.Text.Json.Serialization

Public Class WatchedFolder
    Public Property Path As String = ""
    Public Property Enabled As Boolean = True
End Class

Public Class ServerCredential
    Public Property Server As String = ""
    Public Property Username As String = ""
    Public Property ProtectedPassword As String = ""
    Public Property UseLoggedOnUser As Boolean

    ''' <summary>
    ''' Reduces a stored server entry to a bare host name: trim, strip leading slashes or
    ''' backslashes, then keep the first segment. For example, " \\srv01\share " becomes "srv01",
    ''' and "//srv01/" also becomes "srv01". Null gives an empty string.
    ''' </summary>
    Public Shared Function NormalizeServer(server As String) As String
        If server Is Nothing Then Return ""
        Return server.Trim().TrimStart("\"c, "/"c).Split("\"c, "/"c)(0).Trim()
    End Function
End Class

Public Class DatabaseConfig
    Public Property Host As String = "localhost"
    Public Property Port As Integer = 54329
    Public Property Database As String = "welvovio"
    Public Property Username As String = "welvovio"
    Public Property Password As String = ""
End Class

Public Class AppConfig
    Public Property WatchedFolders As New List(Of WatchedFolder)
    Public Property ExcludedPaths As New List(Of String)
    Public Property FolderWizardShown As Boolean
    Public Property ExcludedFolderNames As New List(Of String) From {
        ".git", "node_modules", "$RECYCLE.BIN", "System Volume Information"}
    Public Property ExcludedFilePatterns As New List(Of String) From {"~$*", "*.tmp", "Thumbs.db", "desktop.ini"}
    Public Property OcrEnabled As Boolean = True
    Public Property OcrLanguages As New List(Of String) From {"de-DE", "en-US"}
    Public Property MaxFileSizeMB As Integer = 100
    Public Property MaxTextMB As Integer = 5
    Public Property MaxOcrPages As Integer = 200
    Public Property NetworkRescanMinutes As Integer = 15
    Public Property LocalRescanHours As Integer = 24
    Public Property IndexerThreads As Integer = 2
    Public Property IFilterExtensions As New List(Of String) From {
        ".doc", ".dot", ".xls", ".xlt", ".ppt", ".pps",
        ".rtf", ".msg", ".eml", ".odt", ".ods", ".odp",
        ".vsd", ".vsdx", ".xps"}

    Public Property Hotkey As String = "Ctrl+Alt+Space"
    Public Property CheckForUpdates As Boolean = True
    Public Property PortalUrlOverride As String = ""
    Public Property MaxResults As Integer = 500

    Public Property Database As New DatabaseConfig
    Public Property NetworkCredentials As New List(Of ServerCredential)

    ''' <summary>
    ''' Compares the path's server name case-insensitively against each normalized Server entry and
    ''' returns the first match, so the earliest duplicate entry wins. Returns Nothing when no
    ''' server name is obtained or when NetworkCredentials was deserialized as null.
    ''' </summary>
    Public Function FindCredential(uncPath As String) As ServerCredential
        Dim server = NetworkShare.ServerName(uncPath)
        If server Is Nothing OrElse NetworkCredentials Is Nothing Then Return Nothing
        Return NetworkCredentials.FirstOrDefault(Function(c) String.Equals(
            ServerCredential.NormalizeServer(c.Server), server, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Not written to JSON, so it only reflects how ConfigStore.Load produced this instance.
    ''' </summary>
    <JsonIgnore>
    Public Property IsFallback As Boolean

    ''' <summary>
    ''' A null ExcludedPaths gives an empty list. Blank entries are dropped, and entries that are
    ''' equal after normalization, ignoring case, collapse to the first occurrence.
    ''' </summary>
    Public Function ActiveExclusions() As List(Of String)
        Return If(ExcludedPaths, New List(Of String)) _
            .Where(Function(p) Not String.IsNullOrWhiteSpace(p)) _
            .Select(Function(p) PathUtil.Normalize(p)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Skips disabled folders and blank paths. Entries that differ only in case after normalization
    ''' yield a single root.
    ''' </summary>
    Public Function ActiveRoots() As List(Of String)
        Return WatchedFolders _
            .Where(Function(f) f.Enabled AndAlso Not String.IsNullOrWhiteSpace(f.Path)) _
            .Select(Function(f) PathUtil.Normalize(f.Path)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function
End Class
