' Stand-in for the host platform's element index DOX.Framework.Core.DataElements: elements are rows of
' TORTERIO_DOX.PIDX (HID, NAME, PARENT_HID) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core
    Partial Public Class DataElements

        ''' <summary>The names of the element and its parents, outermost first, joined by separator.</summary>
        Public Shared Function SelectRecursiveNameFromElement(ds As TORTERIODataSource, hid As HID, separator As String) As String
            Dim t As DataTable = ds.RunQuery("SELECT HID, NAME, PARENT_HID FROM TORTERIO_DOX.PIDX WHERE HID=@hid", ds.GetNewParameter("@hid", hid.ToString()))
            If Not t.Columns.Contains("HID") OrElse Not t.Columns.Contains("NAME") Then Return ""
            Dim names As New List(Of String)
            Dim current As String = hid.ToString()
            Do While current <> "" AndAlso names.Count <= t.Rows.Count
                Dim key As String = current
                Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Convert.ToString(x("HID")) = key)
                If r Is Nothing Then Exit Do
                names.Insert(0, Convert.ToString(r("NAME")))
                current = If(t.Columns.Contains("PARENT_HID"), Convert.ToString(r("PARENT_HID")), "")
            Loop
            Return String.Join(separator, names)
        End Function
    End Class
End Namespace
