' Stands in for the NuGet package Google.Apis.Sheets.v4, which is not served here: only the
' members that rdGoogleSheets calls.
Namespace Google.Apis.Sheets.v4
    Public Class SheetsService
        Inherits BaseClientService

        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            Spreadsheets = New SpreadsheetsResource With {.Service = Me, .Values = New SpreadsheetsResource.ValuesResource With {.Service = Me}}
        End Sub

        Public ReadOnly Property Spreadsheets As SpreadsheetsResource
        Public Overrides ReadOnly Property Name As String = "sheets"
        Public Overrides ReadOnly Property BaseUri As String
            Get
                Return GetEffectiveUri(BaseUriOverride, "https://sheets.googleapis.com/")
            End Get
        End Property
        Public Overrides ReadOnly Property BasePath As String = ""
        Public Overrides ReadOnly Property BatchUri As String = "https://sheets.googleapis.com/batch"
        Public Overrides ReadOnly Property BatchPath As String = "batch"
        Public Overrides ReadOnly Property Features As IList(Of String) = New String() {}
    End Class

    Public Class SpreadsheetsResource
        Friend Service As BaseClientService
        Public Property Values As ValuesResource

        Public Function [Get](spreadsheetId As String) As GetRequest(Of Data.Spreadsheet)
            Return New GetRequest(Of Data.Spreadsheet) With {.Service = Service, .Path = "v4/spreadsheets/" & Uri.EscapeDataString(spreadsheetId & "")}
        End Function

        ''' <summary>A GET of one path, its answer read as T.</summary>
        Public Class GetRequest(Of T)
            Friend Service As BaseClientService, Path As String

            Public Function Execute() As T
                ' Failures surface as HttpRequestException from GetJson, not as the
                ' GoogleApiException that the real client throws.
                Return GetJson(Of T)(Service, Path)
            End Function
        End Class

        Public Class ValuesResource
            Friend Service As BaseClientService

            Public Function [Get](spreadsheetId As String, range As String) As GetRequest(Of Data.ValueRange)
                Return New GetRequest(Of Data.ValueRange) With {.Service = Service, .Path = $"v4/spreadsheets/{Uri.EscapeDataString(spreadsheetId & "")}/values/{Uri.EscapeDataString(range & "")}"}
            End Function

            Public Function BatchGet(spreadsheetId As String) As BatchGetRequest
                Return New BatchGetRequest With {.Service = Service, .Path = $"v4/spreadsheets/{Uri.EscapeDataString(spreadsheetId & "")}/values:batchGet"}
            End Function

            Public Class BatchGetRequest
                Friend Service As BaseClientService, Path As String
                Public Property Ranges As Google.Apis.Util.Repeatable(Of String)

                Public Function Execute() As Data.BatchGetValuesResponse
                    ' Ranges must be set: if it is Nothing, this line throws, whereas the real
                    ' request just leaves the ranges parameter out.
                    Return GetJson(Of Data.BatchGetValuesResponse)(Service, Path & "?" & String.Join("&", Ranges.Select(Function(r) "ranges=" & Uri.EscapeDataString(r))))
                End Function
            End Class
        End Class
    End Class
End Namespace

Namespace Google.Apis.Sheets.v4.Data
    Public Class Spreadsheet
        Public Property Sheets As IList(Of Sheet)
    End Class

    Public Class Sheet
        Public Property Properties As SheetProperties
    End Class

    Public Class SheetProperties
        Public Property Title As String
    End Class

    Public Class ValueRange
        Public Property Values As IList(Of IList(Of Object))
    End Class

    Public Class BatchGetValuesResponse
        Public Property ValueRanges As IList(Of ValueRange)
    End Class
End Namespace
