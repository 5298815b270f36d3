' Stand-in for more of the host platform's TORTERIO.BLL.Documents.DocumentHelper (see Document.Store.vb):
' the document data types (the codes of ixDoc.Type) and a stored document's content as a stream.
Imports System.IO
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    Partial Public Class DocumentHelper

        Public Enum DocumentDataType
            Unknown = 0
            Pdf = 1
            Image = 2
            Office = 3
        End Enum

        ''' <summary>The content of document id as a stream, or Nothing when there is none.</summary>
        Public Shared Function OpenDocumentAsStream(id As Integer, ds As TORTERIODataSource, thumbnail As Boolean) As Stream
            Dim doc As Document = LoadDocument(id, ds)
            Return If(doc Is Nothing OrElse doc.Data Is Nothing, Nothing, New MemoryStream(doc.Data))
        End Function
    End Class

End Namespace
