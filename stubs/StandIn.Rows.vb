' Not a platform class: row picking shared by the stand-ins. The data source
' stand-in answers a query with the whole table, so a member that needs some rows picks them here.
Friend Module StubRows

    ''' <summary>The rows of t whose columns equal the given values (pairs of column name and value;
    ''' compared as text, case ignored). A column the table lacks matches no row.</summary>
    Friend Function RowsWhere(t As DataTable, ParamArray pairs As Object()) As DataRow()
        If t Is Nothing Then Return New DataRow() {}
        For i As Integer = 0 To pairs.Length - 1 Step 2
            If Not t.Columns.Contains(CStr(pairs(i))) Then Return New DataRow() {}
        Next
        Return t.Rows.Cast(Of DataRow)().Where(Function(r) Enumerable.Range(0, pairs.Length \ 2).All(
            Function(i) String.Equals(Convert.ToString(r(CStr(pairs(2 * i)))), Convert.ToString(pairs(2 * i + 1)), StringComparison.OrdinalIgnoreCase))).ToArray()
    End Function

    ''' <summary>A table of the same columns holding only the rows RowsWhere picks.</summary>
    Friend Function TableWhere(t As DataTable, ParamArray pairs As Object()) As DataTable
        Dim result As DataTable = If(t Is Nothing, New DataTable(), t.Clone())
        For Each r In RowsWhere(t, pairs)
            result.ImportRow(r)
        Next
        result.AcceptChanges()
        Return result
    End Function

    ''' <summary>The first row RowsWhere picks, or Nothing.</summary>
    Friend Function RowWhere(t As DataTable, ParamArray pairs As Object()) As DataRow
        Return RowsWhere(t, pairs).FirstOrDefault()
    End Function

    ''' <summary>Nothing becomes DBNull, for parameter values.</summary>
    Friend Function DbValue(value As Object) As Object
        Return If(value Is Nothing, DBNull.Value, value)
    End Function
End Module
