' Stand-in for Windows: WMI's print classes, the arrays "Win32_Printer" and "Win32_PrintJob" in
' windows-host.json, queried with the WQL "SELECT * FROM <class> [WHERE <property>=<value>]".
' It holds no handle, so each Dispose has nothing to release.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private Shared ReadOnly Wql As New Regex(
            "^SELECT \* FROM (?<class>\w+)(?: WHERE (?<property>\w+)\s*=\s*(?:(?<number>-?\d+)|'(?<text>(?:[^'\\]|\\.)*)'))?$",
            RegexOptions.IgnoreCase)

        Private ReadOnly _query As String

        Public Sub New(query As String)
            _query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim match = Wql.Match(_query.Trim())
            ' Only queries that match Wql get through. Any other query throws ArgumentException
            ' here, whereas System.Management reports a bad query with ManagementException.
            If Not match.Success Then Throw New ArgumentException($"Invalid query: {_query}")

            Dim className = match.Groups("class").Value
            Dim objects = If(HostState.Load()(className)?.AsArray(), New JsonArray()).
                Select(Function(node) New ManagementObject(className, node.AsObject()))

            If match.Groups("property").Success Then
                Dim wanted = If(match.Groups("number").Success,
                                match.Groups("number").Value,
                                Regex.Replace(match.Groups("text").Value, "\\(.)", "$1"))
                Dim propertyName = match.Groups("property").Value
                objects = objects.Where(
                    Function(o) String.Equals(o(propertyName)?.ToString(), wanted, StringComparison.OrdinalIgnoreCase))
            End If

            Return New ManagementObjectCollection(objects.ToList())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable(Of ManagementObject), IDisposable

        Private ReadOnly _objects As List(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            _objects = objects
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _objects.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ManagementObject) Implements IEnumerable(Of ManagementObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function

        Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ManagementObject
        Implements IDisposable

        Private ReadOnly _className As String
        Private ReadOnly _properties As JsonObject

        Friend Sub New(className As String, properties As JsonObject)
            _className = className
            _properties = properties
        End Sub

        ''' <summary>
        ''' The property's JSON value: a String, an Integer, or Nothing when absent or null.
        ''' </summary>
        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                ' A property the object lacks gives Nothing here, unlike System.Management, which
                ' throws ManagementException. Numbers also come back as Integer, where WMI gives
                ' each its declared type, such as UInt32 for Win32_PrintJob.JobId.
                Dim value = _properties(propertyName)
                If value Is Nothing Then Return Nothing
                If value.GetValueKind() = JsonValueKind.Number Then Return value.GetValue(Of Integer)()
                Return value.GetValue(Of String)()
            End Get
        End Property

        ''' <summary>
        ''' Removes this object from its class's array in windows-host.json.
        ''' </summary>
        Public Sub Delete()
            Dim state = HostState.Load()
            Dim items = state(_className).AsArray()
            items.Remove(items.FirstOrDefault(Function(node) JsonNode.DeepEquals(node, _properties)))
            HostState.Save(state)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public NotInheritable Class ManagementDateTimeConverter

        ''' <summary>
        ''' Turns a DMTF time, yyyyMMddHHmmss.ffffff then + or - and the minutes from UTC, into local time.
        ''' </summary>
        Public Shared Function ToDateTime(dmtfDate As String) As DateTime
            Dim time = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture)
            Dim offset = TimeSpan.FromMinutes(Integer.Parse(dmtfDate.Substring(21), CultureInfo.InvariantCulture))
            Return New DateTimeOffset(time, offset).LocalDateTime
        End Function

    End Class

End Namespace
