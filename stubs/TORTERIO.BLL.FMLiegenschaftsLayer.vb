' Stand-in for the host platform's TORTERIO.BLL.FMLiegenschaftsLayer: the description of a property
' (Liegenschaft) from table T_FMS_LIEGENSCHAFT (LiegId, Bezeichnung, Adresse) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Public Class FMLiegenschaftsLayer

        ''' <summary>Bezeichnung of property liegId ("" when unknown); withId puts the id in front,
        ''' withAddress appends the Adresse column.</summary>
        Public Shared Function GetLiegDaten(ds As TORTERIODataSource, liegId As String, withId As Boolean, withAddress As Boolean) As String
            Dim t As DataTable = ds.RunQuery("SELECT LiegId, Bezeichnung, Adresse FROM T_FMS_LIEGENSCHAFT WHERE LiegId=@liegid", ds.GetNewParameter("@liegid", If(liegId, "")))
            If Not t.Columns.Contains("LiegId") OrElse Not t.Columns.Contains("Bezeichnung") Then Return ""
            Dim row As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("LiegId")), liegId, StringComparison.OrdinalIgnoreCase))
            If row Is Nothing Then Return ""
            Dim text As String = Convert.ToString(row("Bezeichnung"))
            If withId Then text = liegId & " " & text
            If withAddress AndAlso t.Columns.Contains("Adresse") AndAlso Convert.ToString(row("Adresse")) <> "" Then text &= ", " & Convert.ToString(row("Adresse"))
            Return text
        End Function
    End Class

End Namespace
