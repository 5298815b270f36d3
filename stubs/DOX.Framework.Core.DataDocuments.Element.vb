' Stand-in for the host platform's DOX.Framework.Core.DataDocuments: the documents of an element are
' rows of ixDoc (ID, HID, ...) of the data source handed in, optionally narrowed to rows whose column
' filterColumn holds one of the quoted, comma-separated filterValues.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core
    Partial Public Class DataDocuments

        Public Shared Function SelectDocuments(ds As TORTERIODataSource, hid As Object, category As Integer, word As Integer, search As String, filterColumn As String, filterValues As String) As DataTable
            Dim sql As String = "SELECT * FROM ixDoc WHERE HID=@hid" & If(String.IsNullOrEmpty(filterColumn), "", " AND [" & filterColumn & "] IN (" & filterValues & ")")
            Dim t As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@hid", Convert.ToString(hid)))
            Dim values As String() = If(filterValues, "").Split(","c).Select(Function(v) v.Trim().Trim("'"c)).ToArray()
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("HID") Then
                For Each r As DataRow In t.Rows
                    If Convert.ToString(r("HID")) <> Convert.ToString(hid) Then Continue For
                    If Not String.IsNullOrEmpty(filterColumn) AndAlso Not (t.Columns.Contains(filterColumn) AndAlso values.Contains(Convert.ToString(r(filterColumn)))) Then Continue For
                    result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class
End Namespace
