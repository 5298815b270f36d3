' Stand-in for the order-number member of the host platform's TORTERIO.BLL.FMAuftragsverwaltung:
' orders are rows of atv_auftrag (Auftragsnummer, ...) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung
        Private Shared ReadOnly NumberLock As New Object
        Private Shared LastAuftragsNr As Integer

        ''' <summary>One above the highest numeric Auftragsnummer in atv_auftrag and above every
        ''' number this process handed out before.</summary>
        Public Shared Function NextAuftragsNr(ds As TORTERIODataSource) As Integer
            Dim t As DataTable = ds.RunQuery("SELECT MAX(Auftragsnummer) AS Auftragsnummer FROM atv_auftrag")
            Dim max As Integer = 0
            If t.Columns.Contains("Auftragsnummer") Then max = t.Rows.Cast(Of DataRow)().Select(Function(r) CInt(Val(Convert.ToString(r("Auftragsnummer"))))).DefaultIfEmpty(0).Max()
            SyncLock NumberLock
                LastAuftragsNr = Math.Max(max, LastAuftragsNr) + 1
                Return LastAuftragsNr
            End SyncLock
        End Function
    End Class

End Namespace
