' Builds a generic host that registers Windows service support under ServiceName, runs
' IndexerHostedService, logs to a file and, when started interactively, also to single-line
' console output; Run blocks until the host stops.
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Console
Imports Microsoft.Extensions.DependencyInjection
Imports WelvoVio.Core

Module Program

    Public Const ServiceName As String = "WelvoVioIndexer"

    Sub Main(args As String())
        Dim builder = Host.CreateApplicationBuilder(args)

        builder.Services.AddWindowsService(Sub(o) o.ServiceName = ServiceName)

        ' Removes the default logging providers so only these sinks remain.
        builder.Logging.ClearProviders()
        builder.Logging.AddProvider(New FileLoggerProvider("service", LogLevel.Information))
        If Environment.UserInteractive Then
            builder.Logging.AddSimpleConsole(Sub(o) o.SingleLine = True)
        End If

        builder.Services.AddHostedService(Of IndexerHostedService)()

        builder.Build().Run()
    End Sub

End Module
