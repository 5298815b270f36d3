' Stand-in for the host platform's TORTERIO.BLL.FMFirmen: companies are rows of FIRMEN (ID, Firma, ...)
' of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMFirmen

        ''' <summary>The company row, or Nothing.</summary>
        Public Shared Function SelectFirma(ds As TORTERIODataSource, id As Integer) As DataRow
            Return ds.GetFirstRow("SELECT * FROM FIRMEN WHERE ID=@id", ds.GetNewParameter("@id", id))
        End Function
    End Class

End Namespace
