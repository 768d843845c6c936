Imports Microsoft.Extensions.Logging

''' <summary>Fehlerprotokoll in die Logdatei (AppPaths.LogDirectory).</summary>
Public Module ErrorLog
    Private ReadOnly Log As New FileLoggerProvider("welvovio")

    Sub [Error](ex As Exception)
        Log.Write(LogLevel.Error, NameOf(ErrorLog), ex.Message, ex)
    End Sub

    ''' <summary>Lesefehler, die nicht ins Protokoll gehören: der Einstellungsordner fehlt.</summary>
    Function Ignore(ex As Exception) As Boolean
        Return TypeOf ex Is IO.DirectoryNotFoundException
    End Function
End Module
