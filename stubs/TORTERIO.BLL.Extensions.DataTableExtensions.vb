' Stand-in for the host platform's TORTERIO.BLL.Extensions: the DataTable extensions ToHTML, which
' renders a table as an HTML table (a header row of column names, one row per data row, values
' HTML-encoded), and InnerJoin.
Imports System.Net
Imports System.Runtime.CompilerServices

Namespace TORTERIO.BLL.Extensions

    Public Module DataTableExtensions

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

        ''' <summary>
        ''' Joins in place: keeps the rows of table whose key has a row in other, and adds the
        ''' other columns with that row's values.
        ''' </summary>
        <Extension>
        Public Function InnerJoin(table As DataTable, other As DataTable, key As String) As DataTable
            Dim added = other.Columns.Cast(Of DataColumn)().Where(Function(c) Not table.Columns.Contains(c.ColumnName)).ToList()
            For Each c In added
                table.Columns.Add(c.ColumnName, c.DataType)
            Next
            For Each row In table.Rows.Cast(Of DataRow)().ToList()
                Dim match = other.Rows.Cast(Of DataRow)().FirstOrDefault(Function(o) Convert.ToString(o(key)) = Convert.ToString(row(key)))
                If match Is Nothing Then
                    table.Rows.Remove(row)
                Else
                    For Each c In added
                        row(c.ColumnName) = match(c.ColumnName)
                    Next
                End If
            Next
            Return table
        End Function
    End Module

End Namespace
