' Stand-in for the host platform's TORTERIO.BLL.FMDocuments: documents are rows of ixDoc (see
' DocumentHelper) of the data source handed in, keyed by KEY_TYPE (name or number of
' DocumentKeyType) and KEY_VALUE; answers carry Words as Schlagwoerter; inserts are parameterised.
Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMDocuments

        ''' <summary>The documents filed under this key.</summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As DocumentHelper.DocumentKeyType, key As Object) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT *, Words AS Schlagwoerter FROM ixDoc WHERE KEY_TYPE=@keytype AND KEY_VALUE=@key",
                                             ds.GetNewParameter("@keytype", keyType.ToString()), ds.GetNewParameter("@key", Convert.ToString(key)))
            Dim result As DataTable = t.Clone()
            If Not result.Columns.Contains("Schlagwoerter") Then result.Columns.Add("Schlagwoerter")
            If {"KEY_TYPE", "KEY_VALUE"}.All(Function(c) t.Columns.Contains(c)) Then
                For Each r As DataRow In t.Rows
                    Dim kt As String = Convert.ToString(r("KEY_TYPE"))
                    If (String.Equals(kt, keyType.ToString(), StringComparison.OrdinalIgnoreCase) OrElse kt = CInt(keyType).ToString()) AndAlso Convert.ToString(r("KEY_VALUE")) = Convert.ToString(key) Then
                        result.ImportRow(r)
                        If t.Columns.Contains("Words") Then result.Rows(result.Rows.Count - 1)("Schlagwoerter") = r("Words")
                    End If
                Next
            End If
            Return result
        End Function

        Public Shared Function SelectDocument(ds As TORTERIODataSource, id As Object) As Document
            Return DocumentHelper.LoadDocument(CInt(id), ds)
        End Function

        ''' <summary>Files the document (its SourceFile) as a new ixDoc row under its Key.</summary>
        Public Shared Sub InsertDocument(ds As TORTERIODataSource, doc As Document, userId As Integer, context As Object)
            ds.ExcecuteNonQuery("INSERT INTO ixDoc (NAME, Path, Ext, Type, Words, Categories, HID, KEY_TYPE, KEY_VALUE, CRUID, CRDAT) VALUES (@name, @path, @ext, @type, @words, @categories, @hid, @keytype, @keyvalue, @cruid, @crdat)",
                                ds.GetNewParameter("@name", doc.Name), ds.GetNewParameter("@path", doc.SourceFile), ds.GetNewParameter("@ext", doc.Ext),
                                ds.GetNewParameter("@type", doc.DataType), ds.GetNewParameter("@words", doc.Schlagwoerter), ds.GetNewParameter("@categories", doc.Category),
                                ds.GetNewParameter("@hid", doc.Hid), ds.GetNewParameter("@keytype", doc.KeyType.ToString()), ds.GetNewParameter("@keyvalue", doc.Key),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdat", Date.Now))
        End Sub
    End Class

End Namespace
