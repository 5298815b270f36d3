' Stand-in for members of the host platform's TORTERIO.BLL.Documents.Document used to re-file a
' document: its app space and root folder (columns AppSpaceUid, RootFolder of ixDoc) and its XML form
' (XmlSerializer, the form FromXmlString reads).
Imports System.Xml.Serialization

Namespace TORTERIO.BLL.Documents

    Partial Public Class Document
        Public Property AppSpaceUid As String
        Public Property RootFolder As String

        Public Function ToXmlString() As String
            Using w As New IO.StringWriter()
                Call New XmlSerializer(GetType(Document)).Serialize(w, Me)
                Return w.ToString()
            End Using
        End Function
    End Class

End Namespace
