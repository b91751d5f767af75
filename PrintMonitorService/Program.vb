' Starts the monitor as a Windows service host that reads configuration from one JSON file under
' ProgramData. The settings classes are bound from that file, and the helper classes are
' registered as singletons shared by the worker.
Imports System.IO
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports PrintMonitorShared

Module Program

    Sub Main(ByVal args() As String)

        Dim configDir = "C:\ProgramData\PrintMonitor"
        Dim configFile = Path.Combine(configDir, "appsettings.json")

        If Not Directory.Exists(configDir) Then
            Directory.CreateDirectory(configDir)
        End If

        ' The default file next to the executable is copied only when no machine copy exists, so
        ' an edited configuration is never overwritten.
        If Not File.Exists(configFile) Then
            File.Copy(Path.Combine(AppContext.BaseDirectory, "appsettings.json"), configFile)
        End If

        Host.CreateDefaultBuilder(args) _
    .ConfigureAppConfiguration(
        Sub(context, config)

            ' Clearing the default sources leaves this JSON file as the only configuration.
            ' Environment variables and command-line arguments are ignored. Because optional is
            ' False, a missing file stops startup. reloadOnChange feeds the IOptionsMonitor values
            ' the worker reads.
            config.Sources.Clear()

            config.AddJsonFile(
                configFile,
                [optional]:=False,
                reloadOnChange:=True)

        End Sub) _
    .UseWindowsService() _
    .ConfigureServices(Sub(context, services)

                           services.Configure(Of MonitorSettings)(context.Configuration.GetSection("MonitorSettings"))
                           services.Configure(Of MailSettings)(context.Configuration.GetSection("MailSettings"))
                           ' LoggerSettings is bound from the "Logging" section, not a section
                           ' named after the class.
                           services.Configure(Of LoggerSettings)(context.Configuration.GetSection("Logging"))
                           services.AddSingleton(Of Logger)()

                           services.AddSingleton(Of EventAnalyzer)()
                           services.AddSingleton(Of PrinterAnalyzer)()
                           services.AddSingleton(Of QueueMonitor)()
                           services.AddSingleton(Of QueueCleaner)()

                           services.AddHostedService(Of PrintMonitorWorker)()

                       End Sub) _
    .Build() _
    .Run()

    End Sub

End Module
