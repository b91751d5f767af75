' Appends timestamped lines to one text file per day under LogPath and deletes old daily files
' once per calendar day.
Imports System.IO
Imports PrintMonitorShared
Imports Microsoft.Extensions.Options

Public Class Logger

    Private ReadOnly _settings As LoggerSettings
    Private Shared _lastCleanup As Date = Date.MinValue

    Public Sub New(options As IOptions(Of LoggerSettings))
        _settings = options.Value
    End Sub

    Public Sub Write(message As String)

        ' _lastCleanup is Shared and starts at MinValue, so the first Write of each day in the
        ' process runs CleanupLogs.
        If _lastCleanup.Date <> Date.Today Then

            CleanupLogs()
            _lastCleanup = Date.Now

        End If

        Directory.CreateDirectory(_settings.LogPath)

        Dim logFile = Path.Combine(_settings.LogPath,
                                   $"Log_{DateTime.Now:yyyyMMdd}.txt")

        File.AppendAllText(logFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message}" & Environment.NewLine)

    End Sub

    Private Sub CleanupLogs()
        Try

            ' Runs before CreateDirectory, so on a first run with no log folder GetFiles throws
            ' and the empty Catch swallows it. With KeepDays = 7, a file last written 8 days ago
            ' is deleted.
            Dim files = Directory.GetFiles(_settings.LogPath, "Log_*.txt")

            For Each logFile In files

                If (DateTime.Now - File.GetLastWriteTime(logFile)).TotalDays > _settings.KeepDays Then
                    File.Delete(logFile)
                End If

            Next

        Catch
            ' on ignore
        End Try
    End Sub


End Class
