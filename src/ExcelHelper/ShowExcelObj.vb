Namespace Global.ExcelHelper
    Public Class ShowExcelObj
        ''' <summary>
        ''' Sends the table as an Excel download: an HTML table in UTF-8 under the Excel content type,
        ''' a header row of the column names, then one row per data row; then the response ends.
        ''' </summary>
        Public Shared Sub ShowExcel(ByVal table As DataTable, ByVal fileName As String)
            Dim response As HttpResponse = HttpContext.Current.Response
            Dim sb As New System.Text.StringBuilder
            sb.Append("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /></head><body><table border=""1""><tr>")
            For Each col As DataColumn In table.Columns
                sb.Append("<th>" & HttpUtility.HtmlEncode(col.ColumnName) & "</th>")
            Next
            sb.Append("</tr>")
            For Each row As DataRow In table.Rows
                sb.Append("<tr>")
                For Each col As DataColumn In table.Columns
                    sb.Append("<td style=""white-space:pre-wrap"">" & HttpUtility.HtmlEncode(row(col) & "") & "</td>")
                Next
                sb.Append("</tr>")
            Next
            sb.Append("</table></body></html>")
            response.Clear()
            response.ContentType = "application/vnd.ms-excel"
            response.ContentEncoding = System.Text.Encoding.UTF8
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.Write(sb.ToString())
            response.End()
        End Sub
    End Class
End Namespace
