' Stand-in for the host platform's document store TORTERIO.BLL.Documents.DocumentHelper: a document is
' its row of ixDoc (ID, Name, Ext) with its content in T_DOC_BIN (DocId, DocumentData base64), asked of
' the data source handed in; the type follows the extension.
Imports System.IO
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    Partial Public Class DocumentHelper

        Public Enum DocumentDataType
            Unknown
            Pdf
            Image
            Office
        End Enum

        ''' <summary>Document id, or Nothing when ixDoc has no such row.</summary>
        Public Shared Function LoadDocument(id As Integer, ds As TORTERIODataSource) As Document
            Dim t As DataTable = ds.RunQuery("SELECT ID, Name, Ext FROM ixDoc WHERE ID=@id", ds.GetNewParameter("@id", id))
            If Not t.Columns.Contains("ID") Then Return Nothing
            Dim row = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Val(Convert.ToString(r("ID"))) = id)
            If row Is Nothing Then Return Nothing
            Dim ext As String = If(t.Columns.Contains("Ext"), Convert.ToString(row("Ext")), "").Trim("."c).ToLower()
            Dim type As DocumentDataType = DocumentDataType.Unknown
            Select Case ext
                Case "pdf" : type = DocumentDataType.Pdf
                Case "jpg", "jpeg", "png", "gif", "bmp", "tif", "tiff" : type = DocumentDataType.Image
                Case "doc", "docx", "xls", "xlsx", "ppt", "pptx" : type = DocumentDataType.Office
            End Select
            Return New Document With {.ID = id, .Name = If(t.Columns.Contains("Name"), Convert.ToString(row("Name")), ""), .Ext = ext, .DataType = type, .Data = LoadData(id, ds)}
        End Function

        ''' <summary>The content of document id as a stream, or Nothing when there is none.</summary>
        Public Shared Function OpenDocumentAsStream(id As Integer, ds As TORTERIODataSource, thumbnail As Boolean) As Stream
            Dim data As Byte() = LoadData(id, ds)
            Return If(data Is Nothing, Nothing, New MemoryStream(data))
        End Function

        Private Shared Function LoadData(id As Integer, ds As TORTERIODataSource) As Byte()
            Dim t As DataTable = ds.RunQuery("SELECT DocId, DocumentData FROM T_DOC_BIN WHERE DocId=@id", ds.GetNewParameter("@id", id))
            If Not t.Columns.Contains("DocId") OrElse Not t.Columns.Contains("DocumentData") Then Return Nothing
            Dim row = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Val(Convert.ToString(r("DocId"))) = id)
            If row Is Nothing OrElse IsDBNull(row("DocumentData")) Then Return Nothing
            Return If(TypeOf row("DocumentData") Is Byte(), CType(row("DocumentData"), Byte()), Convert.FromBase64String(Convert.ToString(row("DocumentData"))))
        End Function
    End Class

End Namespace
