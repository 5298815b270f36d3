' Stand-in for more of the host platform's TORTERIO.BLL.Documents.Document (see Document.Store.vb):
' the data of a loaded document, already decompressed by LoadDocument.
Namespace TORTERIO.BLL.Documents

    Partial Public Class Document
        Public Function GetDecompressedData() As Byte()
            Return Data
        End Function
    End Class

End Namespace
