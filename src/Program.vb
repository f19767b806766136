''' <summary>
''' Parses Name=Value arguments into a dictionary whose keys ignore case, rejects any Action but the
''' three listed, then builds rdGoogleSheets from the credentials and the token file's text. It
''' hands the other arguments to the writer that Action picks, and any exception, including a
''' missing token file, is reported only by its message on standard error.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Runs one job, named by Action, with Name=Value arguments; returns 1 on any failure.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim a As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each s In args
            ' The split is at the first = only, so a value may itself hold =. An argument without
            ' = gets an empty value, and a repeated name keeps its last value.
            Dim p = s.Split({"="c}, 2)
            a(p(0)) = If(p.Length > 1, p(1), "")
        Next
        Dim v = Function(sName As String) If(a.ContainsKey(sName), a(sName), "")
        ' Argument names ignore case, but the Action value must match exactly, so
        ' action=listsheets is rejected.
        If Not {"ListSpreadsheets", "ListSheets", "Spreadsheet"}.Contains(v("Action")) Then
            Console.Error.WriteLine("usage: rdGoogleConsole Action=ListSpreadsheets|ListSheets|Spreadsheet OutputFile=... ClientID=... ClientSecret=... ApplicationName=... TokenFile=... Username=... [Title=...] [CellRange=...] [DateColumns=...] [NumericColumns=...] [Culture=...]")
            Return 1
        End If
        Try
            Dim g As New rdGoogleSheets(v("ClientID"), v("ClientSecret"), v("ApplicationName"), IO.File.ReadAllText(v("TokenFile")), v("Username"))
            Select Case v("Action")
                Case "ListSpreadsheets" : g.WriteListOfSpreadsheets(v("OutputFile"))
                Case "ListSheets" : g.WriteListOfSheetsByTitle(v("Title"), v("OutputFile"))
                Case Else : g.WriteSpreadsheetByTitle(v("Title"), v("CellRange"), v("DateColumns"), v("NumericColumns"), v("Culture"), v("OutputFile"))
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
