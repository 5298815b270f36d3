' Stand-in for the host platform's TORTERIO.BLL.Extensions: the DataTable.ToHTML extension that
' renders a table as an HTML table (a header row of column names, one row per data row, values
' HTML-encoded).
Imports System.Net
Imports System.Runtime.CompilerServices

Namespace TORTERIO.BLL.Extensions

    Partial Public Module DataTableExtensions

        <Extension()>
        Public Function ToHTML(dt As DataTable) As String
            Dim html As New Text.StringBuilder("<table>")
            html.Append("<tr>")
            For Each c As DataColumn In dt.Columns
                html.Append("<th>").Append(WebUtility.HtmlEncode(c.ColumnName)).Append("</th>")
            Next
            html.Append("</tr>")
            For Each r As DataRow In dt.Rows
                html.Append("<tr>")
                For Each v In r.ItemArray
                    html.Append("<td>").Append(WebUtility.HtmlEncode(Convert.ToString(v))).Append("</td>")
                Next
                html.Append("</tr>")
            Next
            Return html.Append("</table>").ToString()
        End Function
    End Module

End Namespace
