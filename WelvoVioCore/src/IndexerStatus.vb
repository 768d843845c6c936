''' <summary>The indexer's live state.</summary>
Public Class IndexerStatus
    Public Property State As String = ""
    ''' <summary>
    ''' QueueLength and FilesTotal are kept apart from the per-batch progress counters below.
    ''' </summary>
    Public Property QueueLength As Integer
    Public Property FilesTotal As Long
    Public Property LastFile As String
    Public Property LastError As String
    ''' <summary>
    ''' UpdatedAt is a plain Date, so unset it reads as Date.MinValue, unlike the nullable
    ''' BatchStarted.
    ''' </summary>
    Public Property UpdatedAt As DateTime
    Public Property Version As String

    ' ---- Progress of the current indexing batch ----
    ''' <summary>Files handled in the current batch so far.</summary>
    Public Property ProgressDone As Long
    ''' <summary>Total files in the current batch.</summary>
    Public Property ProgressTotal As Long
    ''' <summary>Number of files currently being extracted in parallel.</summary>
    Public Property ActiveWorkers As Integer
    ''' <summary>The folder currently being scanned.</summary>
    Public Property ScanFolder As String
    ''' <summary>Files discovered so far during the current enumeration.</summary>
    Public Property ScanFiles As Long
    ''' <summary>When the current indexing batch started (UTC).</summary>
    Public Property BatchStarted As DateTime?

    ''' <summary>Per-root reachability.</summary>
    Public Property Roots As List(Of RootStatus) = New List(Of RootStatus)()
End Class

''' <summary>Reachability of one configured root.</summary>
Public Class RootStatus
    Public Property Path As String = ""
    Public Property IsNetwork As Boolean
    ''' <summary>
    ''' Defaults to False, so a root reads as unreachable until a check sets it.
    ''' </summary>
    Public Property Reachable As Boolean
    Public Property Message As String
    ''' <summary>Indexed file count, or -1 when unknown.</summary>
    Public Property FileCount As Long = -1
    ''' <summary>
    ''' Nullable, so Nothing until a scan time is recorded for this root.
    ''' </summary>
    Public Property LastScanUtc As DateTime?
End Class
