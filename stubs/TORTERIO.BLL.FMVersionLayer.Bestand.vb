' Stand-in for the host platform's TORTERIO.BLL.FMVersionLayer: the inventory versions (T_FM_VERSION,
' BESTAND = 1) of a department (BER_ID) for a building (RKV_ID), read from the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMVersionLayer

        Public Shared Function GetVersionBestandByBerIdAndRKVId(ds As TORTERIODataSource, berId As Integer, rkvId As String) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT ID, BER_ID, RKV_ID, BESTAND FROM T_FM_VERSION WHERE BER_ID = @berid AND RKV_ID = @rkvid AND BESTAND = 1",
                                             ds.GetNewParameter("@berid", berId), ds.GetNewParameter("@rkvid", rkvId))
            For Each r In t.Rows.Cast(Of DataRow)().ToList()
                If Val(r("BER_ID").ToString()) <> berId OrElse r("RKV_ID").ToString() <> rkvId OrElse r("BESTAND").ToString() <> "1" Then t.Rows.Remove(r)
            Next
            Return t
        End Function
    End Class

End Namespace
