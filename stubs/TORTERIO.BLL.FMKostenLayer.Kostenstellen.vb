' Stand-in for TORTERIO.BLL.FMKostenLayer of the host platform: cost centres are rows of T_KOSTEN;
' inserting one and setting one inactive are parameterised statements through the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMKostenLayer

        Public Shared Function InsertKostenstelle(ds As TORTERIODataSource, id As String, ugroup As String, ogroup As String, name As String, verantwortliche As String, beschreibung As String, gueltigab As Date, gueltigbis As Date, bereich As String, fromWeb As Boolean) As Integer
            Dim iu As New InsertUpateManager(ds, "T_KOSTEN")
            iu.AddDataParameter("ID", id)
            iu.AddDataParameter("UGROUP", ugroup)
            iu.AddDataParameter("OGROUP", ogroup)
            iu.AddDataParameter("NAME", name)
            iu.AddDataParameter("Verwantwortliche", verantwortliche)
            iu.AddDataParameter("Beschreibung", beschreibung)
            iu.AddDataParameter("gültigab", gueltigab)
            iu.AddDataParameter("gültigbis", gueltigbis)
            iu.AddDataParameter("Bereich", bereich)
            iu.AddDataParameter("Aktiv", True)
            Return iu.PerformInsert()
        End Function

        Public Shared Function SetKostenstelleInactive(ds As TORTERIODataSource, id As String) As Integer
            Return ds.ExcecuteNonQuery("UPDATE T_KOSTEN SET Aktiv=0 WHERE ID=@id", ds.GetNewParameter("@id", id))
        End Function
    End Class

End Namespace
