' Turns an IndexerStatus snapshot and a caller-supplied current time into German text for the main
' window headline and the tray tooltip. Liveness is checked first: a snapshot not updated within
' AliveTimeout is reported as unresponsive before any progress is read. Percent, FilesPerMinute
' and Remaining build on each other, and when Percent is Nothing both texts fall back to scan or
' index totals. All members are Shared and keep no state, so the same snapshot and time always
' give the same text.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public NotInheritable Class StatusFormatter
    ' After this span of no heartbeat the daemon is considered dead.
    Public Shared ReadOnly AliveTimeout As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>
    ''' Fixed culture so counts use period thousands separators whatever the machine locale.
    ''' </summary>
    Private Shared ReadOnly De As CultureInfo = CultureInfo.GetCultureInfo("de-DE")

    ''' <summary>
    ''' Private constructor: the class only offers shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function IsAlive(st As IndexerStatus, now As DateTime) As Boolean
        ' Strictly less than, so an update exactly 30 s old counts as dead; a negative difference
        ' counts as alive.
        Return st IsNot Nothing AndAlso (now - st.UpdatedAt) < AliveTimeout
    End Function

    ' Overall progress as a whole percentage; Nothing when nothing is indexing.
    Public Shared Function Percent(st As IndexerStatus) As Integer?
        ' A total of zero or below means no batch is running, and it also avoids dividing by zero.
        If st Is Nothing OrElse st.ProgressTotal <= 0 Then Return Nothing
        ' Floor keeps 999 of 1000 at 99 % until the work is done; Min caps done above total at
        ' 100. Example: 1 of 3 gives 33.33, shown as 33.
        Return CInt(Math.Min(100, Math.Floor(100.0 * st.ProgressDone / st.ProgressTotal)))
    End Function

    ' Files indexed per minute since the batch start; Nothing until files have
    ' actually been done and a non-trivial time has elapsed.
    Public Shared Function FilesPerMinute(st As IndexerStatus, now As DateTime) As Double?
        If st Is Nothing OrElse Not st.BatchStarted.HasValue OrElse st.ProgressDone <= 0 Then Return Nothing
        Dim minutes As Double = (now - st.BatchStarted.Value).TotalMinutes
        ' Below 0.05 min (3 s) the rate is too noisy, e.g. 10 files after 1 s would read 600 per
        ' minute.
        If minutes < 0.05 Then Return Nothing
        Return st.ProgressDone / minutes
    End Function

    ' Remaining time extrapolated from the measured speed; Nothing if unknown.
    Public Shared Function Remaining(st As IndexerStatus, now As DateTime) As TimeSpan?
        Dim perMinute As Double? = FilesPerMinute(st, now)
        If Not perMinute.HasValue OrElse perMinute.Value <= 0 Then Return Nothing
        ' Clamped so done above total gives zero remaining instead of a negative span.
        Dim left As Long = Math.Max(0L, st.ProgressTotal - st.ProgressDone)
        ' Example: total 1000, 250 done in 5 min gives 50 per minute, 750 left, 15 min.
        Return TimeSpan.FromMinutes(left / perMinute.Value)
    End Function

    ' Compact, monotonic duration: "45 s" / "7 min" / "2 h 15 min".
    Public Shared Function FormatDuration(t As TimeSpan) As String
        ' Rounded seconds with a floor of 1, so 0.2 s shows as "1 s".
        If t.TotalSeconds < 60 Then Return Math.Max(1, CInt(Math.Round(t.TotalSeconds))).ToString() & " s"
        ' Minutes round up: 61 s gives "2 min".
        If t.TotalMinutes < 60 Then Return CInt(Math.Ceiling(t.TotalMinutes)).ToString() & " min"
        ' Whole hours plus the padded minute component; 135.5 min gives "2 h 15 min", seconds
        ' dropped.
        Return CInt(Math.Floor(t.TotalHours)).ToString() & " h " & t.Minutes.ToString("00") & " min"
    End Function

    ' German thousands separators for counts.
    Public Shared Function N(value As Long) As String
        ' Example: 1234567 becomes "1.234.567".
        Return value.ToString("N0", De)
    End Function

    Public Shared Function UnreachableRoots(st As IndexerStatus) As List(Of RootStatus)
        If st Is Nothing OrElse st.Roots Is Nothing Then Return New List(Of RootStatus)()
        Return st.Roots.Where(Function(r) Not r.Reachable).ToList()
    End Function

    ' ---- Main window headline -------------------------------------------

    Public Shared Function Headline(st As IndexerStatus, now As DateTime) As String
        If st Is Nothing Then Return "Status unbekannt"
        If Not IsAlive(st, now) Then Return "Indexdienst antwortet nicht"
        ' A state text starting with CleanupPrefix is shown unchanged and takes priority over
        ' progress.
        If st.State IsNot Nothing AndAlso st.State.StartsWith(CleanupPrefix, StringComparison.Ordinal) Then Return st.State

        ' A running batch wins over a folder scan, which wins over the idle total.
        Dim pct As Integer? = Percent(st)
        If pct.HasValue Then
            Return $"Indexiert {N(st.ProgressDone)} von {N(st.ProgressTotal)} Dateien ({pct.Value} %)"
        End If
        If Not String.IsNullOrEmpty(st.ScanFolder) Then
            Return $"Durchsucht Ordner ... {N(st.ScanFiles)} Dateien gefunden"
        End If
        Return $"Bereit - {N(st.FilesTotal)} Dateien im Index"
    End Function

    ' ---- Tray tooltip -----------------------------------------------------

    Public Const TooltipMaxLength As Integer = 127
    ''' <summary>
    ''' Matched ordinally, so the state text must start with exactly these characters, umlaut
    ''' included.
    ''' </summary>
    Public Const CleanupPrefix As String = "Entfernt Daten gelöschter Ordner:"

    Public Shared Function TrayText(st As IndexerStatus, hotkeyText As String, now As DateTime) As String
        Dim lines As New List(Of String)()

        If st Is Nothing Then
            lines.Add("WelvoVio")
        ElseIf Not IsAlive(st, now) Then
            lines.Add("WelvoVio - Indexdienst antwortet nicht")
        Else
            Dim pct As Integer? = Percent(st)
            If pct.HasValue Then
                lines.Add($"WelvoVio - indexiert {pct.Value} %")
                lines.Add($"{N(st.ProgressDone)} von {N(st.ProgressTotal)} Dateien")
                Dim timeLeft As TimeSpan? = Remaining(st, now)
                ' The estimate is appended to the counts line just added, not as a new line.
                If timeLeft.HasValue Then lines(lines.Count - 1) &= $", noch ca. {FormatDuration(timeLeft.Value)}"
            Else
                lines.Add($"WelvoVio - {N(st.FilesTotal)} Dateien im Index")
            End If
            If Not String.IsNullOrEmpty(st.ScanFolder) Then
                lines.Add($"Durchsucht: {ShortPath(st.ScanFolder, 40)} ({N(st.ScanFiles)})")
            End If
            Dim unreach As Integer = UnreachableRoots(st).Count
            ' Singular text for one root; zero unreachable roots adds no line.
            If unreach = 1 Then lines.Add("1 Ordner nicht erreichbar")
            If unreach > 1 Then lines.Add($"{unreach} Ordner nicht erreichbar")
        End If

        ' Added in every branch, including unknown and dead status.
        If Not String.IsNullOrEmpty(hotkeyText) Then lines.Add("Suchen: " & hotkeyText)

        ' Tooltips are capped (127 chars); stop before the first line that would
        ' overflow, cutting only a first line that is too long on its own.
        Dim text As New StringBuilder()
        For Each line As String In lines
            ' The line feed separator counts toward the limit.
            Dim seg As String = If(text.Length = 0, line, vbLf & line)
            If text.Length + seg.Length > TooltipMaxLength Then
                ' Only a first line can be cut; later lines are dropped whole, so the hotkey line
                ' vanishes when earlier lines fill the cap.
                If text.Length = 0 Then text.Append(line.Substring(0, TooltipMaxLength))
                Exit For
            End If
            text.Append(seg)
        Next
        Return text.ToString()
    End Function

    Public Shared Function ShortPath(p As String, maxLength As Integer) As String
        ' Null or short paths pass through unchanged.
        If p Is Nothing OrElse p.Length <= maxLength Then Return p
        ' Trailing backslash trimmed so "C:\a\b\" yields "b" rather than an empty name.
        Dim name As String = Path.GetFileName(p.TrimEnd("\"c))
        ' The 5 reserves room for "\...\" between head and name.
        Dim budget As Integer = maxLength - name.Length - 5
        ' Name too long for a 4-character head: keep the path's tail behind "...", exactly
        ' maxLength characters.
        If budget < 4 Then Return "..." & p.Substring(p.Length - (maxLength - 3))
        ' Example: maxLength 40 and name "Projekte" (8) give budget 27, so 27 + 5 + 8 = 40
        ' characters.
        Return p.Substring(0, budget) & "\...\" & name
    End Function
End Class
