''' <summary>
''' Runs the program's Main as a user would, against the stand-in server over stubs/data.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Four levels above the test binaries' folder, where stubs/data and stubs/token.json are
    ''' looked up.
    ''' </summary>
    Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Holds the output file of the latest Start, and Items reads it straight after. This relies on
    ''' xUnit running the tests of one class one at a time.
    ''' </summary>
    Shared sOut As String

    Shared Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim sUri = $"http://127.0.0.1:{CType(probe.LocalEndpoint, Net.IPEndPoint).Port}/"
        probe.Stop()
        GoogleApiServer.Start(IO.Path.Combine(Root, "stubs/data"), sUri)
        ' Set in the shared constructor, before any test builds rdGoogleBase, which reads this
        ' variable, so service calls go to the local server instead of Google.
        Environment.SetEnvironmentVariable("GOOGLE_API_BASE_URI", sUri)
    End Sub

    Private Shared Function Start(ParamArray args As String()) As Integer
        sOut = IO.Path.GetTempFileName()
        ' The fixed arguments come first, so a test's own arguments override them, because Main's
        ' dictionary keeps the last value for a name; FailuresExitWithOne relies on this for
        ' TokenFile.
        Return rdGoogleConsole.Program.Main({"ClientID=id", "ClientSecret=secret", "ApplicationName=rdTest", "Username=ann",
                                             $"TokenFile={Root}/stubs/token.json", $"OutputFile={sOut}"}.Concat(args).ToArray())
    End Function

    ''' <summary>Each item written, as its attributes Name=Value in order.</summary>
    Private Shared Function Items(ParamArray args As String()) As String()
        Assert.Equal(0, Start(args))
        ' Each item element becomes one string of its attributes in document order. An attribute
        ' absent from an item just does not appear, which is how the expected rows show short
        ' rows.
        Return XDocument.Load(sOut).Root.Elements("item").Select(Function(e) String.Join(" ", e.Attributes().Select(Function(a) $"{a.Name}={a.Value}"))).ToArray()
    End Function

    <Fact>
    Public Sub ListSpreadsheetsLeavesOutUntitledAndGivesOwnerlessAnEmptyAuthor()
        ' The server lists files in file-name order, so bobs comes before orders.
        Assert.Equal({"ID=bobs Name=Bob's Sheet Author= Updated=", "ID=orders Name=Orders 2026 Author=Ann Lee Updated=2026-11-02T10:15:00"},
                     Items("Action=ListSpreadsheets"))
    End Sub

    <Fact>
    Public Sub ListSheetsCountsRowsAndAnEmptySheetHasNone()
        Assert.Equal({"Name=Orders Rows=4", "Name=Stock Rows=5", "Name=Notes Rows=0"}, Items("Action=ListSheets", "Title=Orders 2026"))
    End Sub

    <Fact>
    Public Sub ATitleWithAQuoteIsFound()
        Assert.Equal({"Name=Sheet1 Rows=2"}, Items("Action=ListSheets", "Title=Bob's Sheet"))
    End Sub

    <Fact>
    Public Sub SpreadsheetReadsDatesAndNumbersInTheGivenCulture()
        ' Date is listed as a number too, where de-DE would read 31.10.2026 as 31102026.
        Assert.Equal({"Date=2026-10-31T00:00:00 Item=Bolts Qty=1235 item_2=M8 _1stPick=yes", "Date=soon Item=Nuts",
                      "Date=2026-11-01T00:00:00 Qty=n/a item_2= _1stPick=no"},
                     Items("Action=Spreadsheet", "Title=Orders 2026", "CellRange=Orders", "DateColumns=Date", "NumericColumns=Qty,Date", "Culture=de-DE"))
    End Sub

    <Fact>
    Public Sub RangesSideBySideStayAlignedPastShortRowsAndReadEnUsByDefault()
        Assert.Equal({"Date=31.10.2026 Item=Bolts Qty=1.234,56 Day=2026-10-31T00:00:00 Count=1235", "Date=soon Item=Nuts Day=2026-11-01T00:00:00 Count=12",
                      "Date=01.11.2026 Qty=n/a Day=2026-11-02T00:00:00 Count=3", "Day=2026-11-03T00:00:00 Count=4"},
                     Items("Action=Spreadsheet", "Title=Orders 2026", "CellRange=Orders!A:C,Stock!A:B", "DateColumns=Day", "NumericColumns=Count"))
    End Sub

    <Fact>
    Public Sub MakeHeaderNamesWhatTheSheetCannot()
        ' Expects Nothing to become Column and a name that cannot start an XML name to get a
        ' leading underscore. A name that clashes, ignoring case, with taken names gets the next
        ' free suffix: name and name_2 are taken, so name_3.
        Assert.Equal("Column", rdGoogleConsole.rdGoogleSheets.MakeHeader(Nothing, {}))
        Assert.Equal("_-x", rdGoogleConsole.rdGoogleSheets.MakeHeader("-x", {}))
        Assert.Equal("name_3", rdGoogleConsole.rdGoogleSheets.MakeHeader("name", {"Name", "NAME_2"}))
    End Sub

    <Fact>
    Public Sub FailuresExitWithOne()
        Dim err As New IO.StringWriter()
        ' Standard error stays redirected for the rest of the process, which lets the usage text
        ' be checked.
        Console.SetError(err)
        Assert.Equal(1, Start("Action=Nope"))
        Assert.StartsWith("usage:", err.ToString())
        Dim sToken = IO.Path.GetTempFileName()
        ' A truncated JSON token makes the rdGoogleBase constructor fail inside Main's Try, which
        ' must still give 1.
        IO.File.WriteAllText(sToken, "{""access_token"": ")
        Assert.Equal(1, Start("Action=ListSpreadsheets", $"TokenFile={sToken}"))
        ' A title that no spreadsheet has must end in an exception inside the job, giving 1,
        ' rather than in an empty list.
        Assert.Equal(1, Start("Action=ListSheets", "Title=Nobody's"))
    End Sub
End Class
