' Stand-in for the host platform's TORTERIO.BLL.FMDocuments: saves a document's record (row of ixDoc; Name = its file)
' as parameterised SQL through the data source handed in.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Documents

Namespace TORTERIO.BLL

    Partial Public Class FMDocuments

        Public Shared Sub UpdateDocument(ds As TORTERIODataSource, doc As Document, userId As Integer)
            ds.ExcecuteNonQuery("UPDATE ixDoc SET AppSpaceUid=@appspace, RootFolder=@root, Name=@dest, CHUID=@chuid, CHDATE=@chdate WHERE ID=@id",
                                ds.GetNewParameter("@appspace", doc.AppSpaceUid), ds.GetNewParameter("@root", doc.RootFolder),
                                ds.GetNewParameter("@dest", doc.DestFile), ds.GetNewParameter("@chuid", userId),
                                ds.GetNewParameter("@chdate", DateTime.Now), ds.GetNewParameter("@id", doc.Id))
        End Sub
    End Class

End Namespace
