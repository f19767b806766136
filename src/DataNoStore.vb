' Parses a JSON string on a background task, then deserializes the result into the requested type.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class DataNoStore

    Public Shared Async Function ReadJsonString(Of T)(sJson As String) As Task(Of T)
        Dim jObj As JToken = Nothing
        Await TaskEx.Run(Sub()
                             jObj = JToken.Parse(sJson)
                         End Sub)
        If jObj Is Nothing Then Return Nothing
        ' The parsed token is turned back into text so the typed deserialization works from a
        ' string.
        Return JsonConvert.DeserializeObject(Of T)(jObj.ToString)
    End Function


End Class
