' Stand-in for members of the host platform's TORTERIO.BLL.FMPerson: persons are rows of PERSONEN
' (PNR, IDENT, ...), users rows of USERS (UID, PNR) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The person rows with this PNR.</summary>
        Public Shared Function GetPersonByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Return TableWhere(ds.RunQuery("SELECT * FROM PERSONEN WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr)), "PNR", pnr)
        End Function

        ''' <summary>The PNR of the user with this ID, or "".</summary>
        Public Shared Function GetPersonByID(ds As TORTERIODataSource, id As Integer) As String
            Dim r As DataRow = RowWhere(ds.RunQuery("SELECT UID, PNR FROM USERS WHERE UID=@uid", ds.GetNewParameter("@uid", id)), "UID", id)
            Return If(r Is Nothing, "", r("PNR").ToString())
        End Function
    End Class

End Namespace
