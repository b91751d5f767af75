' Stand-in for Windows: the event log, over "EventLogs" in windows-host.json, where each log holds
' events as { "Id": N, "Level": N, "TimeCreated": "<DMTF time>" }. It holds no handle, so each Dispose
' has nothing to release.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Management
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace System.Diagnostics.Eventing.Reader

    Public Enum PathType
        LogName = 1
    End Enum

    Public Class EventLogQuery

        Friend ReadOnly Path As String
        Friend ReadOnly Query As String

        Public Sub New(path As String, pathType As PathType, query As String)
            Me.Path = path
            Me.Query = query
        End Sub

    End Class

    Public Class EventRecord
        Implements IDisposable

        Public Property Id As Integer

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class EventLogReader
        Implements IDisposable

        Private ReadOnly _events As Queue(Of EventRecord)

        ''' <summary>
        ''' Reads the log's events whose Level is the query's Level=N (all of them when it names none)
        ''' and, when the query has timediff(@SystemTime) &lt;= N, that are at most N milliseconds old.
        ''' </summary>
        Public Sub New(eventQuery As EventLogQuery)
            Dim level = Regex.Match(eventQuery.Query, "Level=(\d+)")
            Dim age = Regex.Match(eventQuery.Query, "timediff\(@SystemTime\)\s*<=\s*(\d+)")
            Dim events = HostState.Load()("EventLogs")?(eventQuery.Path)?.AsArray()
            _events = New Queue(Of EventRecord)(
                If(events, New JsonArray()).
                Where(Function(e) Not level.Success OrElse e("Level").GetValue(Of Integer)() = Integer.Parse(level.Groups(1).Value)).
                Where(Function(e) Not age.Success OrElse
                          (DateTime.Now - ManagementDateTimeConverter.ToDateTime(e("TimeCreated").GetValue(Of String)())).TotalMilliseconds <= Long.Parse(age.Groups(1).Value)).
                Select(Function(e) New EventRecord With {.Id = e("Id").GetValue(Of Integer)()}))
        End Sub

        Public Function ReadEvent() As EventRecord
            Return If(_events.Count > 0, _events.Dequeue(), Nothing)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
