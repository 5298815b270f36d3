' Stand-in for the host platform's Word report maker TORTERIO.BLL.Report.Word: NewWordFromTemplate
' turns a Word template (.dotx, a zip package) into a document (.docx) written to the stream, with
' every #column# in word/document.xml replaced by that column of the data's first row (a column of
' rows lists each row's values).
Imports System.IO
Imports System.IO.Compression
Imports System.Security
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Report

    Partial Public Class Word
        Private Const TemplateType As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.template.main+xml"
        Private Const DocumentType As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml"

        Public Shared Sub NewWordFromTemplate(ds As TORTERIODataSource, templatePath As String, output As Stream, data As DataTable)
            Using template As ZipArchive = ZipFile.OpenRead(templatePath), result As New ZipArchive(output, ZipArchiveMode.Create, True)
                For Each entry In template.Entries
                    Dim text As String
                    Using r As New StreamReader(entry.Open())
                        text = r.ReadToEnd()
                    End Using
                    If entry.FullName = "[Content_Types].xml" Then text = text.Replace(TemplateType, DocumentType)
                    If entry.FullName = "word/document.xml" AndAlso data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                        For Each c As DataColumn In data.Columns
                            text = text.Replace("#" & c.ColumnName & "#", SecurityElement.Escape(CellText(data.Rows(0)(c))))
                        Next
                    End If
                    Using w As New StreamWriter(result.CreateEntry(entry.FullName).Open())
                        w.Write(text)
                    End Using
                Next
            End Using
            log4net.LogManager.GetLogger(GetType(Word)).Info("Word document from " & templatePath)
        End Sub

        Private Shared Function CellText(value As Object) As String
            If TypeOf value Is DataRow() Then Return String.Join("; ", CType(value, DataRow()).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) Convert.ToString(v)).Where(Function(v) v <> ""))))
            Return Convert.ToString(value)
        End Function
    End Class

End Namespace
