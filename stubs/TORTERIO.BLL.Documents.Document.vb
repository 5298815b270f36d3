' Stand-in for the host platform's TORTERIO.BLL.Documents.Document and DocumentHelper: a document of
' the document store, rows of ixdoc (ID, RKV = key type "HID"/"RKV", HID = key, Categories,
' AppSpaceUid, RootFolder, DestFile) of the data source handed in; XML form by XmlSerializer.
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    <Serializable>
    Partial Public Class Document
        Public Property Id As Integer
        Public Property Key As String
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property Categories As String
        Public Property AppSpaceUid As String
        Public Property RootFolder As String
        Public Property SourceFile As String
        Public Property DestFile As String

        Public Function ToXmlString() As String
            Using w As New IO.StringWriter()
                Dim s As New XmlSerializer(GetType(Document))
                s.Serialize(w, Me)
                Return w.ToString()
            End Using
        End Function

        Public Shared Function FromXmlString(xml As String) As Document
            Using r As New IO.StringReader(xml)
                Return CType(New XmlSerializer(GetType(Document)).Deserialize(r), Document)
            End Using
        End Function
    End Class

    Partial Public Class DocumentHelper

        Public Enum DocumentKeyType
            None = 0
            HID = 1
            RKVID = 2
        End Enum

        ''' <summary>The document with this ID (Nothing when there is none).</summary>
        Public Shared Function LoadDocument(id As Integer, ds As TORTERIODataSource) As Document
            Dim r As DataRow = RowWhere(ds.RunQuery("SELECT * FROM ixdoc WHERE ID=@id", ds.GetNewParameter("@id", id)), "ID", id)
            If r Is Nothing Then Return Nothing
            Dim text = Function(c As String) If(r.Table.Columns.Contains(c), r(c).ToString(), "")
            Return New Document With {.Id = id, .Key = text("HID"), .Categories = text("Categories"), .AppSpaceUid = text("AppSpaceUid"),
                                      .RootFolder = text("RootFolder"), .DestFile = text("DestFile"),
                                      .KeyType = If(text("RKV").Equals("HID", StringComparison.OrdinalIgnoreCase), DocumentKeyType.HID, DocumentKeyType.RKVID)}
        End Function
    End Class

End Namespace
