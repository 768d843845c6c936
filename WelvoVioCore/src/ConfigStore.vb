' Loads and saves AppConfig as indented JSON at a single file path and can watch that file for
' outside edits. Changed is raised only after StartWatching has been called. File events are
' debounced by a one-shot timer, so a burst of writes raises Changed once, on a timer thread.
Imports System.Text.Json
Imports System.Threading

Public Class ConfigStore
    Implements IDisposable

    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True
    }

    Private ReadOnly _file As String
    Private _watcher As IO.FileSystemWatcher
    Private _debounce As Timer

    Public Event Changed As EventHandler

    Public Sub New(Optional file As String = Nothing)
        _file = If(file, AppPaths.ConfigFile)
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _file
        End Get
    End Property

    ''' <summary>
    ''' A missing file or JSON null yields a default config flagged IsFallback. An IOException is
    ''' retried four times with 100 ms pauses; on the fifth attempt it propagates, as parse errors
    ''' do.
    ''' </summary>
    Public Function Load() As AppConfig
        If Not IO.File.Exists(_file) Then
            Return New AppConfig With {.IsFallback = True}
        End If

        For attempt = 1 To 5
            Try
                Dim json = IO.File.ReadAllText(_file)
                Dim cfg = JsonSerializer.Deserialize(Of AppConfig)(json, JsonOptions)
                If cfg Is Nothing Then Return New AppConfig With {.IsFallback = True}
                Return cfg
            Catch ex As IO.IOException When attempt < 5
                Thread.Sleep(100)
            End Try
        Next

        Return New AppConfig With {.IsFallback = True}
    End Function

    Public Sub Save(cfg As AppConfig)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(_file))
        ' Writing to a temp file and then moving it over the target means readers never see a
        ' half-written config.
        Dim tmp = _file & ".tmp"
        IO.File.WriteAllText(tmp, JsonSerializer.Serialize(cfg, JsonOptions))
        IO.File.Move(tmp, _file, True)
    End Sub

    Public Sub StartWatching()
        Dim dir = IO.Path.GetDirectoryName(_file)
        IO.Directory.CreateDirectory(dir)

        ' The timer is created disarmed, and it fires only when OnFileEvent arms it.
        _debounce = New Timer(Sub(s) RaiseEvent Changed(Me, EventArgs.Empty), Nothing, Timeout.Infinite, Timeout.Infinite)

        _watcher = New IO.FileSystemWatcher(dir, IO.Path.GetFileName(_file)) With {
            .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite
        }

        AddHandler _watcher.Changed, AddressOf OnFileEvent
        AddHandler _watcher.Created, AddressOf OnFileEvent
        AddHandler _watcher.Renamed, AddressOf OnFileEvent

        _watcher.EnableRaisingEvents = True
    End Sub

    Private Sub OnFileEvent(sender As Object, e As IO.FileSystemEventArgs)
        ' Each event pushes the single shot back to 1000 ms from now.
        _debounce?.Change(1000, Timeout.Infinite)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _watcher?.Dispose()
        _debounce?.Dispose()
    End Sub

End Class
