' Stand-in for the host platform's TORTERIO.BLL.FMPerson: persons are rows of T_FMS_Person (PNR,
' IDENT, DSTNRZK, EMAIL) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The T_FMS_Person rows of this PNR.</summary>
        Public Shared Function GetPersonByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Return StubRows.TableWhere(ds.RunQuery("SELECT * FROM T_FMS_Person WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, ""))), "PNR", pnr)
        End Function
    End Class

End Namespace
