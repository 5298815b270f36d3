' Stand-in for the host platform's TORTERIO.BLL.FMWebPlan: projects are rows of FMS_PROJEKT (ID,
' Nummer, Name) of the data source handed in; the full name is made from them.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMWebPlan

        ''' <summary>The project row with a column Fullname ("Nummer Name", or the name alone when
        ''' withNumber is False); Nothing when there is no such project.</summary>
        Public Shared Function GetProjectWithName(ds As TORTERIODataSource, id As Integer, withNumber As Boolean) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT ID, Nummer, Name FROM FMS_PROJEKT WHERE ID=@id", ds.GetNewParameter("@id", id))
            If t.Rows.Count = 0 Then Return Nothing
            t.Columns.Add("Fullname", GetType(String))
            Dim r As DataRow = t.Rows(0)
            r("Fullname") = If(withNumber AndAlso t.Columns.Contains("Nummer"), r("Nummer").ToString() & " ", "") & r("Name").ToString()
            Return r
        End Function
    End Class

End Namespace
