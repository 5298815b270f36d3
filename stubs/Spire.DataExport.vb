' Working replacement for Spire.DataExport (a commercial export library no registry serves): the
' members DataExport calls. TXTExport writes a DataTable as CSV (ExportType Csv: fields separated
' by the culture's list separator, quoted where needed) or tab-separated text, XMLExport as XML
' (<Table><Row><Column>value</Column>...</Row></Table>); values are formatted with DataFormats in
' its culture. SaveToStream writes UTF-8 into the stream, SaveToFile into FileName.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Spire.DataExport.Common

    Public Enum ActionType
        None
        OpenView
        Print
    End Enum

    Public Enum ExportSource
        DataTable
        SqlCommand
        ListView
    End Enum

    ''' <summary>Formats for the values of an export.</summary>
    Partial Public Class DataFormats
        Public Property CultureName As String = CultureInfo.CurrentCulture.Name
        Public Property Currency As String = ""
        Public Property DateTime As String = ""
        Public Property Float As String = ""
        Public Property [Integer] As String = ""
        Public Property Time As String = ""

        Public ReadOnly Property Culture As CultureInfo
            Get
                Return CultureInfo.GetCultureInfo(If(CultureName, ""))
            End Get
        End Property

        ''' <summary>The value as text: dates, times, integers, floats and decimals in their formats.</summary>
        Public Function Format(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim c As CultureInfo = Culture
            Select Case True
                Case TypeOf value Is Date : Return CDate(value).ToString(Me.DateTime, c)
                Case TypeOf value Is TimeSpan : Return (New Date(0) + CType(value, TimeSpan)).ToString(Time, c)
                Case TypeOf value Is Byte, TypeOf value Is Short, TypeOf value Is Integer, TypeOf value Is Long : Return CLng(value).ToString([Integer], c)
                Case TypeOf value Is Single, TypeOf value Is Double : Return CDbl(value).ToString(Float, c)
                Case TypeOf value Is Decimal : Return CDec(value).ToString(Currency, c)
                Case Else : Return Convert.ToString(value, c)
            End Select
        End Function
    End Class

    ''' <summary>What every export has: the source table, formats, file name, and saving.</summary>
    Partial Public MustInherit Class ExportBase
        ''' <summary>
        ''' ActionAfterExport and DataSource are stored but never read in this stub: every export is
        ''' written from DataTable, and nothing is opened or printed after saving, whereas
        ''' Spire.DataExport acts on both settings.
        ''' </summary>
        Public Property ActionAfterExport As ActionType = ActionType.None
        Public Property DataSource As ExportSource = ExportSource.DataTable
        Public Property DataTable As DataTable
        Public Property FileName As String
        Public ReadOnly Property DataFormats As New DataFormats()

        Protected MustOverride Sub Write(writer As TextWriter)

        Public Sub SaveToStream(stream As Stream)
            Dim writer As New StreamWriter(stream, New UTF8Encoding(False))
            Write(writer)
            writer.Flush()
        End Sub

        Public Sub SaveToFile()
            Using stream As New FileStream(FileName, FileMode.Create)
                SaveToStream(stream)
            End Using
        End Sub
    End Class

End Namespace

Namespace Spire.DataExport.TXT

    Public Enum TextExportType
        Txt
        Csv
    End Enum

    Partial Public Class TXTExport
        Inherits Common.ExportBase

        Public Property ExportType As TextExportType = TextExportType.Txt

        Protected Overrides Sub Write(writer As TextWriter)
            Dim sep As String = If(ExportType = TextExportType.Csv, DataFormats.Culture.TextInfo.ListSeparator, vbTab)
            writer.WriteLine(String.Join(sep, DataTable.Columns.Cast(Of DataColumn)().Select(Function(c) Field(c.ColumnName, sep))))
            For Each row As DataRow In DataTable.Rows
                writer.WriteLine(String.Join(sep, row.ItemArray.Select(Function(v) Field(DataFormats.Format(v), sep))))
            Next
        End Sub

        Private Function Field(text As String, sep As String) As String
            If ExportType <> TextExportType.Csv OrElse Not (text.Contains(sep) OrElse text.Contains("""") OrElse text.Contains(vbLf) OrElse text.Contains(vbCr)) Then Return text
            Return """" & text.Replace("""", """""") & """"
        End Function
    End Class

End Namespace

Namespace Spire.DataExport.XML

    Partial Public Class XMLExport
        Inherits Common.ExportBase

        Protected Overrides Sub Write(writer As TextWriter)
            Using xml As XmlWriter = XmlWriter.Create(writer, New XmlWriterSettings With {.Indent = True, .CloseOutput = False})
                xml.WriteStartElement("Table")
                For Each row As DataRow In DataTable.Rows
                    xml.WriteStartElement("Row")
                    For Each col As DataColumn In DataTable.Columns
                        xml.WriteElementString(XmlConvert.EncodeLocalName(col.ColumnName), DataFormats.Format(row(col)))
                    Next
                    xml.WriteEndElement()
                Next
                xml.WriteEndElement()
            End Using
        End Sub
    End Class

End Namespace
