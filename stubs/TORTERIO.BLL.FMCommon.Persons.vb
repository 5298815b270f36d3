' Stand-in for the person members of the host platform's TORTERIO.BLL.FMCommon: persons are rows of
' T_FMS_PERSON (PNR, AKGRK, FNAM, VNAM, EMAIL), users rows of ixUser (ID, PNR), read from the data
' source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The person row of pnr, or Nothing.</summary>
        Public Shared Function GetPerson(ds As TORTERIODataSource, pnr As String) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT * FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            If Not t.Columns.Contains("PNR") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("PNR")).Trim(), Convert.ToString(pnr).Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The e-mail addresses of the persons: a ";" list of PNRs when list is True, else one
        ''' PNR; addresses joined by ";", or defaultValue ("" for Nothing) when none is found.</summary>
        Public Shared Function GetEmailFromPNR(ds As TORTERIODataSource, pnr As Object, list As Boolean, defaultValue As Object) As String
            Dim pnrs As String() = If(list, Convert.ToString(pnr).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries), New String() {Convert.ToString(pnr)})
            Dim mails As New List(Of String)
            For Each p In pnrs.Where(Function(x) x.Trim() <> "")
                Dim r As DataRow = GetPerson(ds, p)
                If r IsNot Nothing AndAlso r.Table.Columns.Contains("EMAIL") AndAlso Convert.ToString(r("EMAIL")) <> "" Then mails.Add(Convert.ToString(r("EMAIL")))
            Next
            Return If(mails.Count > 0, String.Join(";", mails), Convert.ToString(defaultValue))
        End Function

        ''' <summary>The PNR of user uid (ixUser), or "".</summary>
        Public Shared Function GetPNRbyUID(ds As TORTERIODataSource, uid As Object) As String
            Dim t As DataTable = ds.RunQuery("SELECT ID, PNR FROM ixUser WHERE ID=@id", ds.GetNewParameter("@id", Convert.ToString(uid)))
            If Not t.Columns.Contains("ID") OrElse Not t.Columns.Contains("PNR") Then Return ""
            Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Convert.ToString(x("ID")) = Convert.ToString(uid))
            Return If(r Is Nothing, "", Convert.ToString(r("PNR")))
        End Function
    End Class

End Namespace
