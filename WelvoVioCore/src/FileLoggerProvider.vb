' Writes log entries from the Microsoft.Extensions.Logging pipeline as text lines, one file per
' day and prefix, in the application log directory. The provider gives each category a nested
' FileLogger that keeps only the category name and hands level checks and writes back to the
' provider. Level filtering, line formatting and the file lock therefore live in one place.
' Construction also creates the log directory and deletes any of this prefix's files that were
' last written more than 14 days ago.
Imports Microsoft.Extensions.Logging

Public Class FileLoggerProvider
    Implements Microsoft.Extensions.Logging.ILoggerProvider

    Private ReadOnly _prefix As String
    Private ReadOnly _lock As New Object
    ''' <summary>
    ''' Levels below this one are dropped. With LogLevel.None as the minimum, nothing is written at
    ''' all.
    ''' </summary>
    Private ReadOnly _minLevel As LogLevel

    Public Sub New(prefix As String, Optional minLevel As LogLevel = LogLevel.Information)
        _prefix = prefix
        _minLevel = minLevel
        ' Any failure while creating the directory or deleting old files is ignored, so the
        ' provider can still be constructed.
        Try
            IO.Directory.CreateDirectory(AppPaths.LogDirectory)
            For Each f In IO.Directory.GetFiles(AppPaths.LogDirectory, prefix & "-*.log")
                If IO.File.GetLastWriteTime(f) < Date.Now.AddDays(-14) Then
                    IO.File.Delete(f)
                End If
            Next
        Catch
        End Try
    End Sub

    Public Function CreateLogger(categoryName As String) As Microsoft.Extensions.Logging.ILogger Implements Microsoft.Extensions.Logging.ILoggerProvider.CreateLogger
        Return New FileLogger(Me, categoryName)
    End Function

    Friend Function IsEnabled(level As LogLevel) As Boolean
        ' With the default minimum of Information, Trace and Debug are rejected and Warning
        ' passes. None is excluded because it only means that logging is off.
        Return level >= _minLevel AndAlso level <> LogLevel.None
    End Function

    Friend Sub Write(level As LogLevel, category As String, message As String, ex As Exception)
        ' The level name is cut to its first four letters, so Information gives INFO, Warning
        ' gives WARN and Critical gives CRIT.
        Dim line = $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} [{level.ToString().Substring(0, 4).ToUpperInvariant()}] {ShortCategory(category)}: {message}"
        If ex IsNot Nothing Then line &= Environment.NewLine & ex.ToString()
        ' The lock serializes appends from all loggers of this provider. A failing file write is
        ' swallowed, so the caller gets no exception from it.
        SyncLock _lock
            Try
                IO.File.AppendAllText(IO.Path.Combine(AppPaths.LogDirectory, $"{_prefix}-{Date.Now:yyyyMMdd}.log"), line & Environment.NewLine)
            Catch
            End Try
        End SyncLock
    End Sub

    Private Shared Function ShortCategory(c As String) As String
        ' "WelvoVio.Core.Updater" becomes "Updater". A name without a dot is kept whole.
        Dim i = c.LastIndexOf("."c)
        Return If(i < 0, c, c.Substring(i + 1))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Class FileLogger
        Implements Microsoft.Extensions.Logging.ILogger

        Private ReadOnly _provider As FileLoggerProvider
        Private ReadOnly _category As String

        Public Sub New(provider As FileLoggerProvider, category As String)
            _provider = provider
            _category = category
        End Sub

        Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements Microsoft.Extensions.Logging.ILogger.BeginScope
            Return Nothing
        End Function

        Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements Microsoft.Extensions.Logging.ILogger.IsEnabled
            Return _provider.IsEnabled(logLevel)
        End Function

        Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements Microsoft.Extensions.Logging.ILogger.Log
            ' The level is checked first, so the formatter is never called for entries that are
            ' filtered out.
            If Not IsEnabled(logLevel) Then Return
            _provider.Write(logLevel, _category, formatter(state, exception), exception)
        End Sub
    End Class

End Class
