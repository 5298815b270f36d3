' Stand-in for the host platform's document store: TORTERIO.BLL.Documents.Document (one document
' with its data; read from its XML form), DocumentHelper (key types, loading a stored document) and
' TORTERIO.BLL.FMDocuments (listing and inserting documents). The store is the tables ixDoc
' (ID, Name, Label, Ext, RKVID = key, KeyType, Category, Word, Words = tags, Type, AppSpaceUid, RootFolder) and T_DOC_BIN (DocId, DocumentData,
' BinaryFormat; 0 = GZip-compressed), read and written through the data source.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents
    Partial Public Class Document
        Public Property Id As Integer
        Public Property Name As String
        Public Property Label As String
        Public Property Ext As String
        Public Property Key As String
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property Category As Integer
        Public Property Word As Integer
        Public Property SourceFile As String
        Public Property DestFile As String
        Public Property Data As Byte()

        ''' <summary>A document from its XML form (element names = property names, Data in Base64).</summary>
        Public Shared Function FromXmlString(xml As String) As Document
            Using reader As New StringReader(xml)
                Return CType(New XmlSerializer(GetType(Document)).Deserialize(reader), Document)
            End Using
        End Function

        Public Shared Function GetDecompressedData(data As Byte()) As Byte()
            Using source As New GZipStream(New MemoryStream(data), CompressionMode.Decompress), target As New MemoryStream()
                source.CopyTo(target)
                Return target.ToArray()
            End Using
        End Function
    End Class

    Partial Public Class DocumentHelper
        Public Enum DocumentKeyType
            None
            AuftragsNr
            AuftragsNummer
            Atvnr
            RKVID
            HID
        End Enum

        Public Shared Function LoadDocument(id As Integer, ds As TORTERIODataSource) As Document
            Dim doc As DataRow = ds.RunQuery("SELECT * FROM ixDoc WHERE ID = @id", ds.GetNewParameter("@id", id)).
                Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("ID")) = id)
            If doc Is Nothing Then Return Nothing
            Dim bin As DataRow = ds.RunQuery("SELECT DocId, DocumentData, BinaryFormat FROM T_DOC_BIN WHERE DocId = @id", ds.GetNewParameter("@id", id)).
                Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("DocId")) = id)
            Dim data As Byte() = Nothing
            If bin IsNot Nothing Then
                data = If(TypeOf bin("DocumentData") Is Byte(), CType(bin("DocumentData"), Byte()), Convert.FromBase64String(bin("DocumentData").ToString()))
                If bin.Table.Columns.Contains("BinaryFormat") AndAlso Not IsDBNull(bin("BinaryFormat")) AndAlso CInt(bin("BinaryFormat")) = 0 Then data = Document.GetDecompressedData(data)
            End If
            Dim text As Func(Of String, String) = Function(c) If(doc.Table.Columns.Contains(c) AndAlso Not IsDBNull(doc(c)), doc(c).ToString(), Nothing)
            Return New Document With {.Id = id, .Name = text("Name"), .Label = text("Label"), .Ext = text("Ext"), .Key = text("RKVID"), .Data = data,
                                      .Category = CInt(If(text("Category"), "0")), .Word = CInt(If(text("Word"), "0")), .DestFile = text("Name"),
                                      .Schlagwoerter = If(text("Words"), ""), .DataType = CInt(If(text("Type"), "0")),
                                      .KeyType = If(text("KeyType") Is Nothing, DocumentKeyType.None, CType([Enum].Parse(GetType(DocumentKeyType), text("KeyType"), True), DocumentKeyType)),
                                      .AppSpaceUid = text("AppSpaceUid"), .RootFolder = text("RootFolder")}
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL
    Partial Public Class FMDocuments
        ''' <summary>The documents stored under the key (ixDoc rows whose RKVID is the key, of this KeyType when they name one).</summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As Documents.DocumentHelper.DocumentKeyType, key As String) As DataTable
            Dim all As DataTable = ds.RunQuery("SELECT ID, Name, Label, Ext, RKVID, Words AS Schlagwoerter FROM ixDoc WHERE RKVID = @key", ds.GetNewParameter("@key", key))
            Dim result As DataTable = all.Clone()
            If all.Columns.Contains("RKVID") Then
                For Each r As DataRow In all.Rows
                    Dim kt As String = If(all.Columns.Contains("KeyType"), r("KeyType").ToString(), "") ' a row without key type matches any
                    If r("RKVID").ToString() = key AndAlso (kt = "" OrElse kt = keyType.ToString()) Then result.ImportRow(r)
                Next
            End If
            Return result
        End Function

        ''' <summary>Stores the document (its Data, else the bytes of its SourceFile) and returns its new id.</summary>
        Public Shared Function InsertDocument(ds As TORTERIODataSource, doc As Documents.Document, userId As Integer, transaction As Object) As Integer
            Dim id As Integer = FMCommon.GetMaxAutoIDFromTable(ds, "ixDoc", "ID") + 1
            Dim data As Byte() = If(doc.Data, If(Not String.IsNullOrEmpty(doc.SourceFile) AndAlso File.Exists(doc.SourceFile), File.ReadAllBytes(doc.SourceFile), New Byte() {}))
            Dim insert As New InsertUpateManager(ds, "ixDoc")
            insert.AddDataParameter("ID", id)
            insert.AddDataParameter("Name", doc.Name)
            insert.AddDataParameter("Label", doc.Label)
            insert.AddDataParameter("Ext", doc.Ext)
            insert.AddDataParameter("RKVID", doc.Key)
            insert.AddDataParameter("KeyType", doc.KeyType.ToString())
            insert.AddDataParameter("Category", doc.Category)
            insert.AddDataParameter("Word", doc.Word)
            insert.AddDataParameter("Words", doc.Schlagwoerter)
            insert.AddDataParameter("Type", doc.DataType)
            insert.AddCRParameters(userId)
            insert.PerformInsert()
            Dim bin As New InsertUpateManager(ds, "T_DOC_BIN")
            bin.AddDataParameter("DocId", id)
            bin.AddDataParameter("DocumentData", data)
            bin.AddDataParameter("BinaryFormat", 1)
            bin.PerformInsert()
            Return id
        End Function
    End Class
End Namespace
