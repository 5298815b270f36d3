' Stand-in for FMDocuments.SelectDocument of the host platform (TORTERIO.BLL.FMDocuments): one stored
' document (see Document.Store.vb).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FMDocuments
        Public Shared Function SelectDocument(ds As TORTERIODataSource, id As Object) As Documents.Document
            Return Documents.DocumentHelper.LoadDocument(CInt(id), ds)
        End Function
    End Class
End Namespace
