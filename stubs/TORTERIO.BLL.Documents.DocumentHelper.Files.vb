' Stand-in for DocumentHelper.SaveDocument of the host platform (TORTERIO.BLL.Documents): writes a
' stored document's data (see Document.Store.vb) to a file.
Imports System.IO
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents
    Partial Public Class DocumentHelper
        ''' <summary>Writes the data of document id to fileName (folders created).</summary>
        Public Shared Sub SaveDocument(ds As TORTERIODataSource, id As Object, fileName As String)
            Dim doc As Document = LoadDocument(CInt(id), ds)
            If doc Is Nothing OrElse doc.Data Is Nothing Then Throw New FileNotFoundException("No stored data for document " & Convert.ToString(id))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
            File.WriteAllBytes(fileName, doc.Data)
        End Sub
    End Class
End Namespace
