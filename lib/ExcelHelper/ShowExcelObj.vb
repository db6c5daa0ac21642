Imports System.Globalization
Imports System.Text

''' <summary>Sends report tables to the browser as Excel sheets.</summary>
Public NotInheritable Class ShowExcelObj

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sends table as an .xls download named fileName (an HTML table with UTF-8 meta, which Excel
    ''' and LibreOffice open as a sheet named sheetName) and ends the response.
    ''' - dataNoField: the data-number column the report builders fill so that it carries the row
    '''   order (rows are inserted out of order, e.g. "00007", "11205002"); rows go out sorted by
    '''   it, rows with equal numbers in table order. showDataNo False leaves the column itself out
    '''   of the sheet.
    ''' - groupField: the column, or comma-separated columns, whose value change starts a new group
    '''   ("GroupNo", "acvPlanCode, acvOutlayCode "). Each group after the first begins on a new
    '''   printed page, under its own header row. Names not in the table are ignored, so a field
    '''   the builder did not add means no grouping.
    ''' - showHeader: a header row of column captions.
    ''' arg7, arg8, arg9, arg11, arg12 and arg13 complete the 13-argument call form of the pages
    ''' (Nothing, 1, 0, Nothing, Nothing, Nothing); this export has no setting they would change.
    ''' The response is ended with CompleteRequest after the file is flushed and further output is
    ''' suppressed, not with Response.End: a caller's Catch (FrmPrint1) would otherwise catch the
    ''' ThreadAbortException and append an alert to the file.
    ''' </summary>
    Public Shared Sub ShowExcel(ByVal table As DataTable, ByVal fileName As String, ByVal groupField As String, ByVal showHeader As Boolean,
                                ByVal dataNoField As String, ByVal showDataNo As Boolean, ByVal arg7 As Object, ByVal arg8 As Integer,
                                ByVal arg9 As Integer, ByVal sheetName As String, ByVal arg11 As Object, ByVal arg12 As Object, ByVal arg13 As Object)
        If table Is Nothing Then Throw New ArgumentNullException("table")
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then Throw New InvalidOperationException("ShowExcel needs an HTTP request to answer.")
        Dim body() As Byte = Encoding.UTF8.GetBytes(ToHtml(table, groupField, showHeader, dataNoField, showDataNo, sheetName))

        Dim r As HttpResponse = ctx.Response
        r.Clear()
        r.ContentType = "application/vnd.ms-excel"
        r.Charset = "utf-8"
        r.ContentEncoding = Encoding.UTF8
        r.AddHeader("Content-Disposition", Disposition(fileName))
        r.BinaryWrite(Encoding.UTF8.GetPreamble())
        r.BinaryWrite(body)
        r.Flush()
        r.SuppressContent = True
        If ctx.ApplicationInstance IsNot Nothing Then ctx.ApplicationInstance.CompleteRequest()
    End Sub

    Private Shared Function Disposition(ByVal fileName As String) As String
        Dim name As New StringBuilder
        For Each ch As Char In (fileName & "")
            If ch >= " "c AndAlso ch <> """"c AndAlso ch <> "\"c AndAlso ch <> "/"c Then name.Append(ch)
        Next
        If name.Length = 0 Then name.Append("Report.xls")
        Dim ascii As New StringBuilder
        For Each ch As Char In name.ToString()
            ascii.Append(If(AscW(ch) < 128, ch, "_"c))
        Next
        Dim value As String = "attachment; filename=""" & ascii.ToString() & """"
        If ascii.ToString() <> name.ToString() Then value &= "; filename*=UTF-8''" & Uri.EscapeDataString(name.ToString())
        Return value
    End Function

    Private Shared Function ToHtml(ByVal table As DataTable, ByVal groupField As String, ByVal showHeader As Boolean,
                                   ByVal dataNoField As String, ByVal showDataNo As Boolean, ByVal sheetName As String) As String
        Dim noCol As DataColumn = FindColumn(table, dataNoField)
        Dim cols As New List(Of DataColumn)
        For Each c As DataColumn In table.Columns
            If c IsNot noCol OrElse showDataNo Then cols.Add(c)
        Next
        Dim groupCols As New List(Of DataColumn)
        For Each name As String In (groupField & "").Split(","c)
            Dim c As DataColumn = FindColumn(table, name)
            If c IsNot Nothing Then groupCols.Add(c)
        Next

        Dim sb As New StringBuilder
        sb.Append("<html xmlns:o=""urn:schemas-microsoft-com:office:office"" xmlns:x=""urn:schemas-microsoft-com:office:excel"">")
        sb.Append("<head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />")
        If sheetName <> "" Then
            sb.Append("<!--[if gte mso 9]><xml><x:ExcelWorkbook><x:ExcelWorksheets><x:ExcelWorksheet><x:Name>")
            sb.Append(HttpUtility.HtmlEncode(sheetName))
            sb.Append("</x:Name><x:WorksheetOptions><x:DisplayGridlines/></x:WorksheetOptions></x:ExcelWorksheet></x:ExcelWorksheets></x:ExcelWorkbook></xml><![endif]-->")
        End If
        sb.Append("</head><body><table border=""1"">")
        Dim prevKey As String = Nothing
        Dim first As Boolean = True
        For Each row As DataRow In OrderedRows(table, noCol)
            Dim key As New StringBuilder
            For Each c As DataColumn In groupCols
                key.Append(row(c) & "").Append(ChrW(1))
            Next
            Dim pageBreak As Boolean = Not first AndAlso groupCols.Count > 0 AndAlso key.ToString() <> prevKey
            If showHeader AndAlso (first OrElse pageBreak) Then
                sb.Append(If(pageBreak, "<tr style=""page-break-before:always"">", "<tr>"))
                For Each c As DataColumn In cols
                    sb.Append("<th>").Append(HttpUtility.HtmlEncode(c.Caption)).Append("</th>")
                Next
                sb.Append("</tr>")
                pageBreak = False
            End If
            sb.Append(If(pageBreak, "<tr style=""page-break-before:always"">", "<tr>"))
            For Each c As DataColumn In cols
                sb.Append(Cell(row(c)))
            Next
            sb.Append("</tr>")
            prevKey = key.ToString()
            first = False
        Next
        If first AndAlso showHeader Then
            sb.Append("<tr>")
            For Each c As DataColumn In cols
                sb.Append("<th>").Append(HttpUtility.HtmlEncode(c.Caption)).Append("</th>")
            Next
            sb.Append("</tr>")
        End If
        sb.Append("</table></body></html>")
        Return sb.ToString()
    End Function

    Private Shared Function FindColumn(ByVal table As DataTable, ByVal name As String) As DataColumn
        name = (name & "").Trim()
        If name = "" OrElse Not table.Columns.Contains(name) Then Return Nothing
        Return table.Columns(name)
    End Function

    ''' <summary>The live rows, sorted by the text of noCol when there is one; ties keep table order.</summary>
    Private Shared Function OrderedRows(ByVal table As DataTable, ByVal noCol As DataColumn) As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        For Each row As DataRow In table.Rows
            If row.RowState <> DataRowState.Deleted Then rows.Add(row)
        Next
        If noCol Is Nothing Then Return rows
        Dim index As New Dictionary(Of DataRow, Integer)
        For i As Integer = 0 To rows.Count - 1
            index(rows(i)) = i
        Next
        rows.Sort(Function(a, b)
                      Dim c As Integer = String.CompareOrdinal(a(noCol) & "", b(noCol) & "")
                      Return If(c <> 0, c, index(a).CompareTo(index(b)))
                  End Function)
        Return rows
    End Function

    ''' <summary>
    ''' One cell. Digit strings that Excel would turn into numbers and so lose their leading zeros
    ''' (codes such as "0251", "00012") or precision (more than 15 digits) are marked as text.
    ''' </summary>
    Private Shared Function Cell(ByVal value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return "<td></td>"
        Dim text As String
        If TypeOf value Is Date Then
            Dim d As Date = CDate(value)
            text = d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss"), CultureInfo.InvariantCulture)
        ElseIf TypeOf value Is IFormattable Then
            text = CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Else
            text = value.ToString()
        End If
        Dim asText As Boolean = TypeOf value Is String AndAlso text.Length > 1 AndAlso
                                (text(0) = "0"c OrElse text.Length > 15) AndAlso IsDigits(text)
        Dim html As String = HttpUtility.HtmlEncode(text).Replace(vbCrLf, vbLf).Replace(vbLf, "<br style=""mso-data-placement:same-cell"" />")
        Return If(asText, "<td style=""mso-number-format:'\@'"">", "<td>") & html & "</td>"
    End Function

    Private Shared Function IsDigits(ByVal s As String) As Boolean
        For Each ch As Char In s
            If ch < "0"c OrElse ch > "9"c Then Return False
        Next
        Return True
    End Function

End Class
