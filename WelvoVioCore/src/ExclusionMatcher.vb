Imports System.Text.RegularExpressions

''' <summary>Decides whether a file or folder should be excluded from indexing, per <see cref="AppConfig"/>.</summary>
Public Class ExclusionMatcher
    Private ReadOnly _folders As HashSet(Of String)
    Private ReadOnly _patterns As List(Of Regex)
    Private ReadOnly _paths As List(Of String)

    Public Sub New(ByVal cfg As AppConfig)
        ' Folder names match whole and case-insensitively, with no glob support.
        _folders = New HashSet(Of String)(cfg.ExcludedFolderNames, StringComparer.OrdinalIgnoreCase)
        ' Blank patterns are dropped and the rest trimmed. Each regex is compiled once here,
        ' when the matcher is built.
        _patterns = (From p In cfg.ExcludedFilePatterns
                     Where Not String.IsNullOrWhiteSpace(p)
                     Select New Regex(GlobToRegex(p.Trim()), RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)).ToList()
        _paths = cfg.ActiveExclusions()
    End Sub

    ''' <summary>Escapes a glob and converts * and ? into regex equivalents.</summary>
    Public Shared Function GlobToRegex(ByVal glob As String) As String
        ' Anchored to the whole name. For example, "*.tmp" escapes to "\*\.tmp" and becomes
        ' "^.*\.tmp$"; each "?" matches exactly one character.
        Return "^" & Regex.Escape(glob).Replace("\*", ".*").Replace("\?", ".") & "$"
    End Function

    ''' <summary>True if a directory <em>name</em> matches an excluded folder name (not full path).</summary>
    Public Function IsExcludedFolderName(ByVal name As String) As Boolean
        Return _folders.Contains(name)
    End Function

    ''' <summary>True if the absolute path sits under an active excluded location.</summary>
    Public Function IsExcludedLocation(ByVal fullPath As String) As Boolean
        ' An empty location list excludes nothing.
        For Each p In _paths
            If PathUtil.IsUnder(fullPath, p) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True if a file <em>name</em> matches an excluded pattern.</summary>
    Public Function IsExcludedFileName(ByVal name As String) As Boolean
        For Each rx In _patterns
            If rx.IsMatch(name) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Full check for an absolute <paramref name="fullPath"/> under <paramref name="root"/>.</summary>
    Public Function IsExcludedPath(ByVal fullPath As String, ByVal root As String) As Boolean
        ' Any single match excludes. Name patterns and locations are checked before relative
        ' folder segments.
        If IsExcludedFileName(System.IO.Path.GetFileName(fullPath)) Then Return True
        If IsExcludedLocation(fullPath) Then Return True
        ' Splits on backslash only, so forward-slash separators are not split. The last
        ' segment is the file name, so the loop stops at Length - 2. For example, root C:\data
        ' and C:\data\bin\x.dll give ["bin", "x.dll"], and only "bin" is checked.
        Dim rel = System.IO.Path.GetRelativePath(root, fullPath).Split("\"c)
        For i = 0 To rel.Length - 2
            If IsExcludedFolderName(rel(i)) Then Return True
        Next
        Return False
    End Function
End Class
