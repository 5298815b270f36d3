' Stand-in for members of the host platform's TORTERIO.BLL.Documents.Document used to re-file a
' document: its app space and root folder (columns AppSpaceUid, RootFolder of ixDoc) and its XML form
' (XmlSerializer, the form FromXmlString reads; one line, without declaration and namespaces).
Imports System.Xml
Imports System.Xml.Serialization

Namespace TORTERIO.BLL.Documents

    Partial Public Class Document
        Public Property AppSpaceUid As String
        Public Property RootFolder As String

        Public Function ToXmlString() As String
            Using s As New IO.StringWriter(), w As XmlWriter = XmlWriter.Create(s, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                Call New XmlSerializer(GetType(Document)).Serialize(w, Me, New XmlSerializerNamespaces({XmlQualifiedName.Empty}))
                w.Flush()
                Return s.ToString()
            End Using
        End Function
    End Class

End Namespace
