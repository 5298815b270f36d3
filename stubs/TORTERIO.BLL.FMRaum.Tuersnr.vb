' Stand-in for the host platform's TORTERIO.BLL.FMRaum: the room ID (RKV_ID) of a room given by its
' door number, read from T_FM_RAUM (RKV_ID, TUERSNR) of the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMRaum

        Public Shared Function GetRaumIDFromTuersnr(ds As TORTERIODataSource, tuersnr As String) As String
            Dim t As DataTable = ds.RunQuery("SELECT RKV_ID, TUERSNR FROM T_FM_RAUM WHERE TUERSNR = @tuersnr", ds.GetNewParameter("@tuersnr", tuersnr))
            Dim row = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(r("TUERSNR").ToString(), tuersnr, StringComparison.OrdinalIgnoreCase))
            Return If(row Is Nothing, Nothing, row("RKV_ID").ToString())
        End Function
    End Class

End Namespace
