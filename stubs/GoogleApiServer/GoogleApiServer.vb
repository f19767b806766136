' Stands in for Google's Drive v2 and Sheets v4 servers: answers the GETs that rdGoogleConsole
' makes, computed from a folder of JSON files, one per spreadsheet, named by its ID:
' {"title": ..., "ownerNames": [...], "modifiedDate": ..., "sheets": {"Name": [[cell, ...], ...]}}
Public Module GoogleApiServer
    Const SpreadsheetType = "application/vnd.google-apps.spreadsheet"

    ''' <summary>Arguments: the data folder, then the HttpListener prefix.</summary>
    Sub Main(args As String())
        Start(args(0), args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(sFolder As String, sPrefix As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add(sPrefix)
        listener.Start()
        Task.Run(Sub()
                     Do
                         Dim ctx = listener.GetContext()
                         Dim status As HttpStatusCode = HttpStatusCode.OK, body As JToken
                         Try
                             body = Answer(sFolder, ctx.Request)
                         Catch ex As Exception
                             status = If(TryCast(ex, Http.HttpRequestException)?.StatusCode, HttpStatusCode.InternalServerError)
                             body = New JObject From {{"error", New JObject From {{"code", CInt(status)}, {"message", ex.Message}}}}
                         End Try
                         Dim bytes = Text.Encoding.UTF8.GetBytes(body.ToString())
                         ctx.Response.StatusCode = status
                         ctx.Response.ContentType = "application/json; charset=UTF-8"
                         ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                         ctx.Response.Close()
                     Loop
                 End Sub)
        Return listener
    End Function

    Private Function Fail(status As HttpStatusCode, sMessage As String) As Exception
        Return New Http.HttpRequestException(sMessage, Nothing, status)
    End Function

    Private Function Load(sFile As String) As JObject
        Return JsonConvert.DeserializeObject(Of JObject)(IO.File.ReadAllText(sFile), New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
    End Function

    Private Function Answer(sFolder As String, req As HttpListenerRequest) As JToken
        ' Any header starting with "Bearer " passes here, and the token itself is never checked,
        ' unlike Google, which answers 401 to an invalid or expired token.
        If Not (req.Headers("Authorization") & "").StartsWith("Bearer ") Then Throw Fail(HttpStatusCode.Unauthorized, "Request is missing required authentication credential.")
        Dim parts = req.RawUrl.Split("?"c)(0).Trim("/"c).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        If parts(0) = "files" Then
            ' Drive v2 files.list: q holds clauses field = 'value' joined by "and".
            Dim clauses = Regex.Matches(req.QueryString("q") & "", "(\w+)\s*=\s*'((?:[^'\\]|\\.)*)'")
            Dim items As New JArray
            For Each sFile In IO.Directory.GetFiles(sFolder, "*.json").OrderBy(Function(f) f)
                Dim doc = Load(sFile)
                Dim fields As New Dictionary(Of String, String) From {{"mimeType", SpreadsheetType}, {"title", doc.Value(Of String)("title")}}
                ' Only field = 'value' clauses on mimeType or title count. A clause on another
                ' field matches no file, and clauses with other operators, such as contains, are
                ' not parsed, so they filter nothing.
                If clauses.All(Function(m) fields.ContainsKey(m.Groups(1).Value) AndAlso fields(m.Groups(1).Value) = Regex.Replace(m.Groups(2).Value, "\\(.)", "$1")) Then
                    items.Add(New JObject From {{"id", IO.Path.GetFileNameWithoutExtension(sFile)}, {"title", doc("title")}, {"mimeType", SpreadsheetType},
                                                {"ownerNames", doc("ownerNames")}, {"modifiedDate", doc("modifiedDate")}})
                End If
            Next
            Return New JObject From {{"items", items}}
        End If
        Dim sPath = IO.Path.Combine(sFolder, parts.ElementAtOrDefault(2) & ".json")
        If parts.Length < 3 OrElse parts(0) <> "v4" OrElse Not IO.File.Exists(sPath) Then Throw Fail(HttpStatusCode.NotFound, "Requested entity was not found.")
        Dim sheets As JObject = Load(sPath)("sheets")
        If parts.Length = 3 Then
            ' Each sheet carries only its title, whereas Sheets also returns sheetId, index, grid
            ' properties and the spreadsheet's own properties.
            Return New JObject From {{"spreadsheetId", parts(2)}, {"sheets", New JArray(sheets.Properties().Select(Function(p) New JObject From {{"properties", New JObject From {{"title", p.Name}}}}))}}
        ElseIf parts(3) = "values:batchGet" Then
            Return New JObject From {{"spreadsheetId", parts(2)}, {"valueRanges", New JArray(If(req.QueryString.GetValues("ranges"), {}).Select(Function(r) Values(sheets, r)))}}
        End If
        Return Values(sheets, parts(4))
    End Function

    ''' <summary>
    ''' The cells of an A1 range ("Sheet", "Sheet!A1:C9", "'My sheet'!B:C", "A2:C" on the first
    ''' sheet), without the trailing empty cells of a row or the empty rows at the end.
    ''' </summary>
    Private Function Values(sheets As JObject, sRange As String) As JObject
        Dim i = sRange.LastIndexOf("!"c)
        Dim sSheet = If(i >= 0, sRange.Substring(0, i), If(sRange.Contains(":"), "", sRange))
        Dim sCells = If(i >= 0, sRange.Substring(i + 1), If(sRange.Contains(":"), sRange, ""))
        If sSheet.StartsWith("'") Then sSheet = sSheet.Substring(1, sSheet.Length - 2).Replace("''", "'")
        Dim rows = TryCast(If(sSheet = "", sheets.Properties().First().Value, sheets(sSheet)), JArray)
        Dim m = Regex.Match(sCells, "^([A-Z]*)(\d*)(:([A-Z]*)(\d*))?$")
        If rows Is Nothing OrElse Not m.Success Then Throw Fail(HttpStatusCode.BadRequest, $"Unable to parse range: {sRange}")
        Dim column = Function(s As String) s.Aggregate(0, Function(n, c) n * 26 + AscW(c) - 64)
        Dim c1 = Math.Max(column(m.Groups(1).Value), 1), r1 = Math.Max(Val(m.Groups(2).Value), 1)
        Dim c2 = If(m.Groups(3).Success, column(m.Groups(4).Value), column(m.Groups(1).Value))
        Dim r2 = If(m.Groups(3).Success, Val(m.Groups(5).Value), Val(m.Groups(2).Value))
        Dim result As New JArray
        For r As Integer = r1 To If(r2 = 0, rows.Count, Math.Min(r2, rows.Count))
            Dim cells = rows(r - 1).Skip(c1 - 1).Take(If(c2 = 0, Integer.MaxValue, c2 - c1 + 1)).ToList()
            Do While cells.Count > 0 AndAlso cells.Last().ToString() = ""
                cells.RemoveAt(cells.Count - 1)
            Loop
            result.Add(New JArray(cells))
        Next
        Do While result.Count > 0 AndAlso Not result.Last().HasValues
            result.RemoveAt(result.Count - 1)
        Loop
        ' The range is echoed as asked, whereas Sheets returns it normalised with sheet name and
        ' bounds; majorDimension is left out.
        Dim answer As New JObject From {{"range", sRange}}
        If result.Count > 0 Then answer("values") = result
        Return answer
    End Function
End Module
