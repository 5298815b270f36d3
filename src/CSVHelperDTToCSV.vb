' Writes a DataTable through a CsvHelper writer: first one header record of column names, then one
' record per row with fields in column order.
Imports CsvHelper
Imports System.Data

Module CSVHelperDTToCSV


    Public Sub ExportDataTable(writer As CsvWriter, dt As DataTable)

        For Each column As DataColumn In dt.Columns

            writer.WriteField(column.ColumnName)

        Next
        writer.NextRecord()

        For Each drow As DataRow In dt.Rows

            For Each column As DataColumn In dt.Columns

                writer.WriteField(Of Object)(drow(column))

            Next

            writer.NextRecord()

        Next

    End Sub


End Module
