' Exports Google spreadsheet data and Drive listings to XML files, each with an rdData root and
' one item element per record. A spreadsheet can be addressed by ID or by title; a title is turned
' into an ID by a Drive query that takes the first match. For cell data, several ranges are read
' in one batch. Each range's first row supplies the attribute names, and the ranges sit side by
' side, so data row j of every range goes into the same item. Each Drive or Sheets service is
' built from ServiceInitializer and disposed once its requests have run.
Imports System.Xml
Imports Google.Apis.Drive.v2
Imports Google.Apis.Drive.v2.Data
Imports Google.Apis.Sheets.v4
Imports System.Text.RegularExpressions
Imports Google.Apis.Sheets.v4.Data
Imports System.Globalization

Public Class rdGoogleSheets
    Inherits rdGoogleBase

    Public Sub New(sClientID As String, sClientSecret As String, sApplicationName As String, sTokenJson As String, sUsername As String)
        MyBase.New(sClientID, sClientSecret, sApplicationName, sTokenJson, sUsername)
    End Sub

    ''' <summary>
    ''' Column lists are comma-separated and empty entries are dropped, so "Date,,Total" gives two
    ''' names. Null or empty input becomes a one-element array holding Nothing, which matches no
    ''' header. Names must equal headers after MakeHeader cleaning, compared case-sensitively, so a
    ''' header "Order Date" is listed as OrderDate.
    ''' </summary>
    Public Sub WriteSpreadsheetByTitle(sTitle As String, sCellRange As String,
                                       sDateColumns As String, sNumericColumns As String,
                                       sCulture As String, sOutputFile As String)

        Dim DateCols As String() = If(String.IsNullOrEmpty(sDateColumns), New String(0) {}, sDateColumns.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim NumberCols As String() = If(String.IsNullOrEmpty(sNumericColumns), New String(0) {}, sNumericColumns.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        WriteSpreadsheetByTitle(sTitle, sCellRange, DateCols, NumberCols, sCulture, sOutputFile)

    End Sub

    Public Sub WriteSpreadsheetByTitle(sTitle As String, sCellRange As String, sDateColumns As String(), sNumericColumns As String(), sCulture As String, sOutputFile As String)
        Dim sId = GetSpreadsheetIdByTitle(sTitle)
        WriteSpreadsheet(sId, sCellRange, sDateColumns, sNumericColumns, sCulture, sOutputFile)
    End Sub

    ''' <summary>
    ''' sCellRange is a comma-separated list of A1 ranges. The output file is created or overwritten
    ''' only after the batch read succeeds, so a failed request leaves no new file.
    ''' </summary>
    Public Sub WriteSpreadsheet(sID As String, sCellRange As String, sDateColumns As String(), sNumericColumns As String(), sCulture As String, sOutputFile As String)
        ' The culture governs only how cell text is parsed; written values use culture-independent
        ' formats, and an empty culture falls back to en-us.
        Dim ci As CultureInfo = If(String.IsNullOrEmpty(sCulture) = True, New CultureInfo("en-us"), New CultureInfo(sCulture))
        Dim sRanges As String() = sCellRange.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

        Dim spreadsheetBatchGetResponse As BatchGetValuesResponse
        Using sheetsService As New SheetsService(ServiceInitializer)
            Dim request = sheetsService.Spreadsheets.Values.BatchGet(sID)
            ' The response lists value ranges in the requested order, which the column offsets
            ' below rely on to pair cells with headers.
            request.Ranges = New Google.Apis.Util.Repeatable(Of String)(sRanges)
            spreadsheetBatchGetResponse = request.Execute()
        End Using

        Dim xHtml As New XmlTextWriter(sOutputFile, System.Text.Encoding.UTF8)
        xHtml.WriteStartDocument(True)
        xHtml.WriteStartElement("rdData")

        If Not spreadsheetBatchGetResponse.ValueRanges Is Nothing Then
            If spreadsheetBatchGetResponse.ValueRanges.Count > 0 Then

                'header columns (assuming first row is the header)
                Dim sList As New List(Of String)
                ' These are global column positions across all ranges joined left to right,
                ' matching positions in sList.
                Dim DateIndices As New List(Of Integer)
                Dim NumericIndices As New List(Of Integer)
                Dim MaxRows = 0
                ' This is the offset of the current range's first column within sList: with header
                ' widths 3 and 2, the second range's columns become 3 and 4.
                Dim PrevColumns As Integer = 0

                For Each r In spreadsheetBatchGetResponse.ValueRanges
                    If Not r.Values Is Nothing AndAlso r.Values.Count > 0 Then
                        Dim headerRow = r.Values(0)
                        MaxRows = Math.Max(MaxRows, r.Values.Count)
                        For i As Integer = 0 To headerRow.Count() - 1
                            ' Checking against sList gives repeated headers distinct names, even
                            ' across ranges, so two Name headers become Name and Name_2.
                            Dim sHeader As String = MakeHeader(headerRow(i), sList)
                            sList.Add(sHeader)
                            ' A header listed as both a date and a numeric column is treated as a
                            ' date.
                            If sDateColumns.Contains(sHeader) Then
                                DateIndices.Add(PrevColumns + i)
                            ElseIf sNumericColumns.Contains(sHeader) Then
                                NumericIndices.Add(PrevColumns + i)
                            End If
                        Next
                        ' The offset grows by header width alone, so data cells beyond that width
                        ' are never mapped to a name.
                        PrevColumns = PrevColumns + headerRow.Count
                    End If
                Next

                ' Row 0 is the header, so items start at row 1. With ranges of 5 and 3 rows, 4
                ' items are written, and the last two carry only cells from the first range.
                For j As Integer = 1 To MaxRows - 1
                    xHtml.WriteStartElement("item")
                    PrevColumns = 0
                    For Each r In spreadsheetBatchGetResponse.ValueRanges
                        If Not r.Values Is Nothing AndAlso r.Values.Count > 0 Then
                            ' A range that has run out of rows adds no attributes but still
                            ' advances the offset, keeping later ranges aligned with their
                            ' headers.
                            If r.Values.Count <= j Then
                                PrevColumns = PrevColumns + r.Values(0).Count
                            Else
                                Dim row = r.Values(j)
                                ' Cells past the header width have no name and are skipped.
                                For i As Integer = 0 To Math.Min(row.Count, r.Values(0).Count) - 1
                                    Dim oCell = row(i)
                                    ' Null cells produce no attribute, just like trailing cells
                                    ' that the row does not reach.
                                    If oCell Is Nothing Then Continue For
                                    Dim iColumn As Integer = PrevColumns + i
                                    Dim sHeader As String = sList(iColumn)
                                    Dim sCellVal As String = oCell.ToString()
                                    If DateIndices.Contains(iColumn) Then
                                        Dim dTemp As DateTime
                                        ' Parsed dates are written in the sortable
                                        ' yyyy-MM-ddTHH:mm:ss form; text that fails to parse is
                                        ' written unchanged.
                                        If DateTime.TryParse(sCellVal, ci.DateTimeFormat, DateTimeStyles.None, dTemp) = True Then
                                            sCellVal = dTemp.ToString("s")
                                        End If
                                    ElseIf NumericIndices.Contains(iColumn) Then
                                        Dim dTemp As Double
                                        ' NumberStyles.Any accepts grouping, decimals and currency
                                        ' signs. The ###0 format then rounds to a whole number
                                        ' without grouping, so under en-us 1,234.56 is written as
                                        ' 1235.
                                        If Double.TryParse(sCellVal, NumberStyles.Any, ci.NumberFormat, dTemp) = True Then
                                            sCellVal = dTemp.ToString("###0")
                                        End If
                                    End If
                                    xHtml.WriteAttributeString(sHeader, sCellVal)
                                Next
                                PrevColumns = PrevColumns + r.Values(0).Count
                            End If
                        End If
                    Next
                    xHtml.WriteEndElement()
                Next
            End If
        End If

        xHtml.WriteEndDocument()
        xHtml.Flush()
        xHtml.Close()

    End Sub

    Private Function GetSpreadsheetIdByTitle(sTitle As String) As String
        Dim request As FilesResource.ListRequest
        Dim documents As FileList
        ' Backslashes are escaped before quotes so that the backslashes added for quotes are not
        ' doubled: Q1's sales becomes Q1\'s sales. A null title becomes empty.
        Dim sEscapedTitle As String = If(sTitle, "").Replace("\", "\\").Replace("'", "\'")
        Using driveService As New DriveService(ServiceInitializer)
            request = driveService.Files.List
            request.Q = $"mimeType = 'application/vnd.google-apps.spreadsheet' and title = '{sEscapedTitle}'"
            documents = request.Execute()
        End Using
        If Not documents Is Nothing AndAlso Not documents.Items Is Nothing AndAlso documents.Items.Count > 0 Then
            ' Several files may share a title; the first in the response is used, and Nothing is
            ' returned when none match.
            Return documents.Items(0).Id
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one item per titled spreadsheet returned by the Drive query, with its ID, name, first
    ''' owner and modified time.
    ''' </summary>
    Public Sub WriteListOfSpreadsheets(sOutputFile As String)

        Dim request As FilesResource.ListRequest
        Dim documents As FileList
        Using driveService As New DriveService(ServiceInitializer)
            request = driveService.Files.List
            request.Q = "mimeType='application/vnd.google-apps.spreadsheet'"
            documents = request.Execute()
        End Using

        Dim xHtml As New XmlTextWriter(sOutputFile, System.Text.Encoding.UTF8)
        xHtml.WriteStartDocument(True)
        xHtml.WriteStartElement("rdData")
        If Not documents Is Nothing AndAlso Not documents.Items Is Nothing AndAlso documents.Items.Count > 0 Then
            For Each document As Google.Apis.Drive.v2.Data.File In documents.Items
                If Not String.IsNullOrEmpty(document.Title) Then
                    xHtml.WriteStartElement("item")
                    xHtml.WriteAttributeString("ID", document.Id)
                    xHtml.WriteAttributeString("Name", document.Title)
                    ' Empty strings for a missing owner or date keep the same attribute set on
                    ' every item.
                    If Not document.OwnerNames Is Nothing AndAlso document.OwnerNames.Count > 0 Then
                        xHtml.WriteAttributeString("Author", document.OwnerNames(0))
                    Else
                        xHtml.WriteAttributeString("Author", "")
                    End If
                    If document.ModifiedDate.HasValue Then
                        xHtml.WriteAttributeString("Updated", document.ModifiedDate.Value.ToString("s"))
                    Else
                        xHtml.WriteAttributeString("Updated", "")
                    End If

                    xHtml.WriteEndElement()
                End If
            Next
        End If
        xHtml.WriteEndDocument()
        xHtml.Flush()
        xHtml.Close()
    End Sub

    Public Sub WriteListOfSheetsByTitle(sTitle As String, sOutputFile As String)
        Dim sId = GetSpreadsheetIdByTitle(sTitle)
        WriteListOfSheets(sId, sOutputFile)
    End Sub

    ''' <summary>
    ''' Writes one item per sheet with its title and row count, making one values request per sheet
    ''' in addition to the spreadsheet request.
    ''' </summary>
    Public Sub WriteListOfSheets(sID As String, sOutputFile As String)
        ' Unlike WriteSpreadsheet, this method opens the file before any request; the Using block
        ' still closes it if a request throws.
        Using xHtml As New XmlTextWriter(sOutputFile, System.Text.Encoding.UTF8)
            xHtml.WriteStartDocument(True)
            xHtml.WriteStartElement("rdData")

            Using sheetsService As New SheetsService(ServiceInitializer)
                Dim get_request = sheetsService.Spreadsheets.Get(sID)
                Dim docRoot As Google.Apis.Sheets.v4.Data.Spreadsheet = get_request.Execute()

                If Not docRoot Is Nothing Then
                    For Each sheet In docRoot.Sheets
                        'get list of columns
                        Dim valuesRequest = sheetsService.Spreadsheets.Values.Get(sID, sheet.Properties.Title)
                        Dim sheetValues = valuesRequest.Execute()
                        xHtml.WriteStartElement("item")
                        xHtml.WriteAttributeString("Name", sheet.Properties.Title)
                        ' A sheet with no values returns no Values list and is reported as 0 rows.
                        If (sheetValues Is Nothing) OrElse (sheetValues.Values Is Nothing) Then
                            xHtml.WriteAttributeString("Rows", "0")
                        Else
                            xHtml.WriteAttributeString("Rows", sheetValues.Values.Count.ToString("###0"))
                        End If
                        xHtml.WriteEndElement()
                    Next
                End If

            End Using

            xHtml.WriteEndDocument()
            xHtml.Flush()
            xHtml.Close()
        End Using

    End Sub

    ''' <summary>
    ''' After trimming, every character that is not a word character or hyphen is removed. An
    ''' underscore is prefixed unless the result starts with an ASCII letter or underscore, so 1st
    ''' Qty becomes _1stQty. Nothing becomes Column.
    ''' </summary>
    Public Shared Function MakeHeader(header As Object, headers As IEnumerable(Of String)) As String
        ' just in case somebody doesn't read instructions, strip weird characters out of header names
        Dim hdr As String

        If header Is Nothing Then
            hdr = "Column"
        Else
            hdr = Regex.Replace(header.ToString().Trim(), "[^\w\d-]", "")
            If Not Regex.IsMatch(hdr, "^[_a-zA-Z]") Then
                hdr = $"_{hdr}"
            End If
        End If

        ' Clashes are found case-insensitively and resolved with the first free suffix from 2
        ' upward: with Name and Name_2 taken, name becomes name_3.
        If Not headers Is Nothing AndAlso headers.Contains(hdr, StringComparer.InvariantCultureIgnoreCase) Then
            Dim i As Integer = 2
            Dim newHdr As String
            Do
                newHdr = $"{hdr}_{i}"
                i += 1
            Loop While headers.Contains(newHdr, StringComparer.InvariantCultureIgnoreCase)
            hdr = newHdr
        End If

        Return hdr
    End Function


End Class
