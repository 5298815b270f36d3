' Formats a DataRow for log output as comma-separated "name: value" pairs.
Namespace DataImportExtended
Friend Module Logging


    Public Function RowToText(dr As DataRow) As String
        Dim rowstring As String = ""
        For Each col As DataColumn In dr.Table.Columns
            rowstring &= col.ColumnName & ": " & dr(col.ColumnName).ToString & ", "
        Next
        ' Drops the trailing separator, so columns A=1 and B=x give "A: 1, B: x", and a table
        ' without columns yields an empty string.
        If rowstring.Length > 0 Then rowstring = rowstring.Substring(0, rowstring.Length - 2)
        Return rowstring
    End Function

End Module
End Namespace
