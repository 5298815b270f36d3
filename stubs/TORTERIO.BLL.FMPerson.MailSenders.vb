' Stand-in for the mail-address look-ups of the host platform's TORTERIO.BLL.FMPerson: persons are
' rows of T_FMS_PERSON (PNR, EMAIL), users rows of ixuser (ID, email), read from the data source
' handed in; addresses are compared by their SQL (EMAIL=@mail), as the database does.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The PNR of the person with this mail address, or "" when there is none.</summary>
        Public Shared Function GetPNRFromMail(ds As TORTERIODataSource, mail As String) As String
            Dim row As DataRow = RowByMail(ds.RunQuery("SELECT PNR, EMAIL FROM T_FMS_PERSON WHERE EMAIL=@mail", ds.GetNewParameter("@mail", If(mail, ""))), "EMAIL", mail)
            Return If(row Is Nothing, "", Convert.ToString(row("PNR")))
        End Function

        ''' <summary>The id of the user with this mail address, or Nothing when there is none.</summary>
        Public Shared Function GetUIDFromEMail(ds As TORTERIODataSource, mail As String) As Integer?
            Dim row As DataRow = RowByMail(ds.RunQuery("SELECT ID, email FROM ixuser WHERE email=@mail", ds.GetNewParameter("@mail", If(mail, ""))), "email", mail)
            If row Is Nothing Then Return Nothing
            Return CInt(row("ID"))
        End Function

        Private Shared Function RowByMail(t As DataTable, column As String, mail As String) As DataRow
            If Not t.Columns.Contains(column) OrElse String.IsNullOrWhiteSpace(mail) Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r(column)).Trim(), mail.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
