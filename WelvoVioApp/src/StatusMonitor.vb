' Polls the indexer status on a WPF dispatcher timer and exposes the latest result through Current
' and LastError. After every attempt it raises Updated with the status, or with Nothing when the
' database is unreachable or the read fails. Start must be called before any polling happens, and
' Dispose only stops the timer.
Imports WelvoVio.Core
Imports Microsoft.Extensions.Logging
Imports System.Threading.Tasks
Imports System.Windows.Threading

''' <summary>
''' Fragt periodisch den Indexer-Status aus der Datenbank ab und informiert
''' die Oberfläche.
''' </summary>
Public Class StatusMonitor
    Implements IDisposable

    Private ReadOnly _timer As DispatcherTimer
    Private _busy As Boolean
    Private _lastErrorLogged As String

    Public Event Updated As EventHandler(Of IndexerStatus)

    ''' <summary>Der zuletzt gelesene Status (Nothing, wenn die DB nicht erreichbar ist).</summary>
    Public ReadOnly Property Current As IndexerStatus

    ''' <summary>Fehlertext, falls die Datenbank nicht erreichbar ist.</summary>
    Public ReadOnly Property LastError As String

    Public Sub New(interval As TimeSpan)
        ' The timer ticks on the dispatcher of the thread that creates it. Background priority
        ' lets ticks yield to input and rendering.
        _timer = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = interval}
        AddHandler _timer.Tick, Async Sub() Await RefreshAsync()
    End Sub

    Public Sub Start()
        _timer.Start()
        ' The first refresh runs immediately instead of after one interval, and its task is not
        ' awaited.
        RefreshAsync()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
    End Sub

    Public Async Function RefreshAsync() As Task
        ' A call arriving while an earlier one is still awaiting returns at once and raises no
        ' Updated.
        If _busy Then Return
        _busy = True
        Try
            If Not AppHost.DatabaseAvailable OrElse AppHost.Repository Is Nothing Then
                _Current = Nothing
                _LastError = $"Datenbank nicht erreichbar ({AppHost.Config.Database.Host}:{AppHost.Config.Database.Port})"
            Else
                _Current = Await AppHost.Repository.ReadStatusAsync(Nothing)
                _LastError = Nothing
            End If
        Catch ex As System.Exception
            _Current = Nothing
            _LastError = "Status nicht verfügbar: " & ex.Message
            ' Logs a message only when it differs from the last one logged, so an identical
            ' failure repeating on every tick is logged once. The remembered text is never cleared
            ' on success.
            If _LastError <> _lastErrorLogged Then
                _lastErrorLogged = _LastError
                AppHost.Log.LogWarning("Statusabfrage: {Msg}", ex.Message)
            End If
        Finally
            _busy = False
        End Try
        ' Raised after every completed attempt, including the unavailable case; the argument may
        ' be Nothing.
        RaiseEvent Updated(Me, _Current)
    End Function

End Class
