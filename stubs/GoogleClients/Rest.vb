' Part of the stand-in for the NuGet packages Google.Apis.Drive.v2 and Google.Apis.Sheets.v4,
' which are not served here: a GET on the service's own HttpClient, which carries the
' credential, the answer read as JSON.
Friend Module Rest
    Function GetJson(Of T)(service As BaseClientService, path As String) As T
        Dim response = service.HttpClient.GetAsync(service.BaseUri & path).GetAwaiter().GetResult()
        Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not response.IsSuccessStatusCode Then Throw New Net.Http.HttpRequestException($"{CInt(response.StatusCode)} {body}")
        Return JsonConvert.DeserializeObject(Of T)(body)
    End Function
End Module
