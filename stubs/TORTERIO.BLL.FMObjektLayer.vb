' Stand-in for the host platform's TORTERIO.BLL.FMObjektLayer: the description of a building object
' from table T_FMS_OBJEKT (ObjektId of the form "LiegId-ObjNr", Bezeichnung) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Public Class FMObjektLayer

        ''' <summary>Bezeichnung of object objektId ("" when unknown); withId puts the id in front.</summary>
        Public Shared Function GetObjektDaten(ds As TORTERIODataSource, objektId As String, withId As Boolean) As String
            Dim t As DataTable = ds.RunQuery("SELECT ObjektId, Bezeichnung FROM T_FMS_OBJEKT WHERE ObjektId=@objektid", ds.GetNewParameter("@objektid", If(objektId, "")))
            If Not t.Columns.Contains("ObjektId") OrElse Not t.Columns.Contains("Bezeichnung") Then Return ""
            Dim row As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("ObjektId")), objektId, StringComparison.OrdinalIgnoreCase))
            If row Is Nothing Then Return ""
            Return If(withId, objektId & " ", "") & Convert.ToString(row("Bezeichnung"))
        End Function
    End Class

End Namespace
