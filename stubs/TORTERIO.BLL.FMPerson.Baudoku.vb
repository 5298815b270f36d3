' Stand-in for a member of the host platform's TORTERIO.BLL.FMPerson: users are rows of ixuser (ID,
' PNR) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        ''' <summary>The PNR of the user with this ID, or "".</summary>
        Public Shared Function GetPersonByID(ds As TORTERIODataSource, id As Integer) As String
            Dim r As DataRow = ds.GetFirstRow("SELECT ID, PNR FROM ixuser WHERE ID=@id", ds.GetNewParameter("@id", id))
            Return If(r Is Nothing, "", r("PNR").ToString())
        End Function
    End Class

End Namespace
