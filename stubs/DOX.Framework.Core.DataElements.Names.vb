' Stand-in for DataElements.SelectRecursiveNameFromElement of the host platform (DOX.Framework.Core):
' elements are rows of TORTERIO_DOX.PIDX (HID, TEXT) of the data source handed in; the parents of an
' element are the HIDs made of the leading parts of its own ("-" separated).
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core
    Partial Public Class DataElements

        ''' <summary>The texts of the element's parents and of itself, outermost first, joined by separator.</summary>
        Public Shared Function SelectRecursiveNameFromElement(ds As TORTERIODataSource, hid As HID, separator As String) As String
            Dim t As DataTable = ds.RunQuery("SELECT HID, TEXT FROM TORTERIO_DOX.PIDX WHERE @hid LIKE HID + '%'", ds.GetNewParameter("@hid", hid.ToString()))
            If Not t.Columns.Contains("HID") OrElse Not t.Columns.Contains("TEXT") Then Return ""
            Dim parts As String() = hid.ToString().Split("-"c)
            Dim names As New List(Of String)
            For n As Integer = 1 To parts.Length
                Dim key As String = String.Join("-", parts.Take(n))
                Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) String.Equals(Convert.ToString(x("HID")), key, StringComparison.OrdinalIgnoreCase))
                If r IsNot Nothing Then names.Add(Convert.ToString(r("TEXT")))
            Next
            Return String.Join(separator, names)
        End Function
    End Class
End Namespace
