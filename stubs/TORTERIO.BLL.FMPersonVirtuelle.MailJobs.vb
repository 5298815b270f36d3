' Stand-in for the host platform's TORTERIO.BLL.FMPersonVirtuelle: a virtual person (a role) lists its
' real persons in T_FMS_PERSON_VIRTUELL (VPNR, PNR, Aktiv), asked of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPersonVirtuelle
        ''' <summary>All assignments (column PNR) of virtual person pnr, active or not.</summary>
        Public Shared Function GetZuweisungVirtuellePersonAktivInaktiv(ds As TORTERIODataSource, pnr As String, withDetails As Boolean) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT VPNR, PNR, Aktiv FROM T_FMS_PERSON_VIRTUELL WHERE VPNR=@vpnr", ds.GetNewParameter("@vpnr", If(pnr, "")))
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("VPNR") Then
                For Each r In t.Rows.Cast(Of DataRow)().Where(Function(x) Convert.ToString(x("VPNR")).Trim() = If(pnr, "").Trim())
                    result.ImportRow(r)
                Next
            End If
            Return result
        End Function

        ''' <summary>Adds to ids the real persons assigned to pnr (the active ones unless withInactive);
        ''' a person with no assignments is a real person and is added itself.</summary>
        Public Shared Sub GetZuweisungRealePersonen(ds As TORTERIODataSource, pnr As String, withInactive As Boolean, level As Integer, ids As HashSet(Of String))
            Dim t As DataTable = GetZuweisungVirtuellePersonAktivInaktiv(ds, pnr, False)
            If t.Rows.Count = 0 Then
                If Not String.IsNullOrWhiteSpace(pnr) Then ids.Add(pnr.Trim())
                Return
            End If
            For Each r As DataRow In t.Rows
                Dim active As String = If(t.Columns.Contains("Aktiv"), Convert.ToString(r("Aktiv")).Trim(), "1")
                If withInactive OrElse active = "" OrElse active.ToLower() = "true" OrElse Val(active) <> 0 Then ids.Add(Convert.ToString(r("PNR")).Trim())
            Next
        End Sub
    End Class

End Namespace
