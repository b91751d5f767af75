' Stand-in for Windows: the state of the stood-in machine, windows-host.json in the current folder,
' read at each call and written back by the calls that change it.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

Friend Module HostState

    Private Const StateFile As String = "windows-host.json"

    Friend Function Load() As JsonObject
        Return JsonNode.Parse(File.ReadAllText(StateFile)).AsObject()
    End Function

    Friend Sub Save(state As JsonObject)
        File.WriteAllText(StateFile, state.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

End Module
