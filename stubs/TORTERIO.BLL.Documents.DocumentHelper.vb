' Stand-in for the host platform's document helper (TORTERIO.BLL.Documents.DocumentHelper, Document):
' documents are rows of ixDoc (ID, NAME, Path, Ext, Type, Words, Categories, HID, KEY_TYPE,
' KEY_VALUE) of the data source handed in; Path names the stored file (relative to the working folder).
Imports System.IO
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    Partial Public Class DocumentHelper

        Public Enum DocumentKeyType
            None = 0
            RKVID = 1
            AuftragsNummer = 2
            Atvnr = 3
            AuftragsNr = 4
        End Enum

        ''' <summary>The ixDoc row id, or Nothing.</summary>
        Friend Shared Function DocumentRow(ds As TORTERIODataSource, id As Object) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT * FROM ixDoc WHERE ID=@id", ds.GetNewParameter("@id", Convert.ToString(id)))
            If Not t.Columns.Contains("ID") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("ID")) = Convert.ToString(id))
        End Function

        ''' <summary>Document id read from ixDoc; Nothing when there is none.</summary>
        Public Shared Function LoadDocument(id As Integer, ds As TORTERIODataSource) As Document
            Dim r As DataRow = DocumentRow(ds, id)
            If r Is Nothing Then Return Nothing
            Dim v As Func(Of String, String) = Function(c) If(r.Table.Columns.Contains(c), Convert.ToString(r(c)), "")
            Dim keyType As DocumentKeyType = DocumentKeyType.None
            If Not [Enum].TryParse(v("KEY_TYPE"), True, keyType) Then keyType = CType(CInt(Val(v("KEY_TYPE"))), DocumentKeyType)
            Return New Document With {.Id = id, .Name = v("NAME"), .Ext = v("Ext"), .DestFile = v("Path"), .DataType = CInt(Val(v("Type"))),
                                      .Schlagwoerter = v("Words"), .Category = CInt(Val(v("Categories"))), .Hid = v("HID"), .Key = v("KEY_VALUE"), .KeyType = keyType}
        End Function

        ''' <summary>Writes the stored file of document id to fileName (folders created).</summary>
        Public Shared Sub SaveDocument(ds As TORTERIODataSource, id As Object, fileName As String)
            Dim r As DataRow = DocumentRow(ds, id)
            If r Is Nothing OrElse Not r.Table.Columns.Contains("Path") Then Throw New FileNotFoundException("No document " & Convert.ToString(id))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
            File.Copy(Convert.ToString(r("Path")), fileName, True)
        End Sub
    End Class

    <Serializable>
    Partial Public Class Document
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Ext As String = ""
        Public Property Hid As String = ""
        Public Property Key As String = ""
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property Category As Integer
        Public Property Word As Integer
        Public Property DataType As Integer
        Public Property Schlagwoerter As String = ""
        Public Property SourceFile As String = ""
        Public Property DestFile As String = ""
    End Class

End Namespace
