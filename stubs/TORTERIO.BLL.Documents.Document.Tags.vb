' Stand-in for more of the host platform's TORTERIO.BLL.Documents.Document (see Document.Store.vb):
' its tags (ixDoc.Words) and data type (ixDoc.Type).
Namespace TORTERIO.BLL.Documents
    Partial Public Class Document
        Public Property Schlagwoerter As String = ""
        Public Property DataType As Integer
    End Class
End Namespace
