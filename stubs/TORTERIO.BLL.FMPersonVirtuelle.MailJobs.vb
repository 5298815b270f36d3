' Stand-in for more of the host platform's TORTERIO.BLL.FMPersonVirtuelle (see FMPersonVirtuelle.Zuweisung.vb):
' all assignments of a virtual person, from T_FMS_PERSON_VIRTUELL_ZUW (VPNR, PNR) of the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPersonVirtuelle
        ''' <summary>All assignments (column PNR) of virtual person pnr, active or not.</summary>
        Public Shared Function GetZuweisungVirtuellePersonAktivInaktiv(ds As TORTERIODataSource, pnr As String, withDetails As Boolean) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT VPNR, PNR FROM T_FMS_PERSON_VIRTUELL_ZUW WHERE VPNR=@vpnr", ds.GetNewParameter("@vpnr", If(pnr, "")))
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("VPNR") Then
                For Each r In t.Rows.Cast(Of DataRow)().Where(Function(x) Convert.ToString(x("VPNR")).Trim() = If(pnr, "").Trim())
                    result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class

End Namespace
