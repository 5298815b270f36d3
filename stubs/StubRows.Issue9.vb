' Not a stand-in itself: row picking shared by the issue-9 stand-ins. The data source stand-in
' answers a query with a whole table, so a member that needs certain rows picks them here.
Friend Module Issue9Rows

    ''' <summary>The rows of t whose column holds value (compared as text, case ignored).</summary>
    Friend Function RowsWhere(t As DataTable, column As String, value As Object) As List(Of DataRow)
        If t Is Nothing OrElse Not t.Columns.Contains(column) Then Return New List(Of DataRow)
        Dim v As String = Convert.ToString(value)
        Return t.Rows.Cast(Of DataRow)().Where(Function(r) String.Equals(Convert.ToString(r(column)), v, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>The first row of t whose column holds value, or Nothing.</summary>
    Friend Function RowWhere(t As DataTable, column As String, value As Object) As DataRow
        Return RowsWhere(t, column, value).FirstOrDefault()
    End Function

    ''' <summary>A copy of t holding only the rows whose column holds value.</summary>
    Friend Function TableWhere(t As DataTable, column As String, value As Object) As DataTable
        Dim result As DataTable = t.Clone()
        For Each r As DataRow In RowsWhere(t, column, value)
            result.ImportRow(r)
        Next
        result.AcceptChanges()
        Return result
    End Function
End Module
