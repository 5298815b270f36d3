' Stand-in for the host platform's DOX.Framework.Core.DataDocuments: the documents of an element are
' rows of ixDoc (ID, HID, ...) of the data source handed in, optionally narrowed to rows whose column
' filterColumn holds one of the quoted, comma-separated filterValues (asked for as parameters).
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core
    Partial Public Class DataDocuments

        Public Shared Function SelectDocuments(ds As TORTERIODataSource, hid As Object, category As Integer, word As Integer, search As String, filterColumn As String, filterValues As String) As DataTable
            Dim sql As String = "SELECT * FROM ixDoc WHERE HID=@hid"
            Dim params As New List(Of Common.DbParameter) From {ds.GetNewParameter("@hid", Convert.ToString(hid))}
            If Not String.IsNullOrEmpty(filterColumn) Then
                Dim values As String() = If(filterValues, "").Split(","c).Select(Function(v) v.Trim().Trim("'"c)).ToArray()
                sql &= " AND [" & filterColumn & "] IN (" & String.Join(", ", values.Select(Function(v, i) "@f" & i)) & ")"
                params.AddRange(values.Select(Function(v, i) ds.GetNewParameter("@f" & i, v)))
            End If
            Return ds.RunQuery(sql, params.ToArray())
        End Function
    End Class
End Namespace
