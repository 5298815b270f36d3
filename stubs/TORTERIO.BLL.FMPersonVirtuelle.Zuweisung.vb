' Stand-in for the host platform's TORTERIO.BLL.FMPersonVirtuelle: the real persons (PNR) a virtual
' person stands for, from T_FMS_PERSON_VIRTUELL_ZUW (VPNR, PNR) of the data source; with recursive,
' virtual persons among them are resolved in turn. links counts the assignments followed.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPersonVirtuelle

        Public Shared Sub GetZuweisungRealePersonen(ds As TORTERIODataSource, pnr As String, recursive As Boolean, ByRef links As Integer, persons As HashSet(Of String))
            Dim t As DataTable = ds.RunQuery("SELECT VPNR, PNR FROM T_FMS_PERSON_VIRTUELL_ZUW WHERE VPNR = @pnr", ds.GetNewParameter("@pnr", pnr))
            Dim all = t.Rows.Cast(Of DataRow)().ToList()
            For Each r In all.Where(Function(x) x("VPNR").ToString() = pnr)
                links += 1
                Dim real As String = r("PNR").ToString()
                If recursive AndAlso all.Any(Function(x) x("VPNR").ToString() = real) Then
                    GetZuweisungRealePersonen(ds, real, True, links, persons)
                Else
                    persons.Add(real)
                End If
            Next
        End Sub
    End Class

End Namespace
