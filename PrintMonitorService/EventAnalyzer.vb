' Collects recent Error-level events from the PrintService operational log as "EventID=n" strings
' for the alert mail.
Imports System.Diagnostics.Eventing.Reader

Public Class EventAnalyzer

    Private ReadOnly _logger As Logger

    Public Sub New(logger As Logger)
        _logger = logger
    End Sub

    Public Function GetRecentErrors(minutes As Integer) As List(Of String)

        Dim result As New List(Of String)

        Try

            ' Level 2 selects Error events only, and only those of the last given minutes.
            Dim query As New EventLogQuery(
                "Microsoft-Windows-PrintService/Operational",
                PathType.LogName,
                $"*[System[(Level=2) and TimeCreated[timediff(@SystemTime) <= {minutes * 60000L}]]]")

            ' timediff is measured in milliseconds, so minutes = 5 puts 300000 in the query.
            Using reader As New EventLogReader(query)

                Dim evt = reader.ReadEvent()

                While evt IsNot Nothing

                    result.Add($"EventID={evt.Id}")

                    ' Each event is disposed before the next is read, so only one event handle is
                    ' open at a time.
                    evt.Dispose()
                    evt = reader.ReadEvent()

                End While

            End Using

        Catch ex As Exception
            ' Log l'erreur
            _logger.Write(ex.Message)
        End Try

        ' If the log cannot be opened or read, the caught error is logged and the events gathered
        ' so far are returned, possibly none.
        Return result

    End Function

End Class
