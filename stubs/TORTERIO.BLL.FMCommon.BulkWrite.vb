' Stand-in for the host platform's TORTERIO.BLL.FMCommon.BulkWriteDataTable: a bulk copy of a
' DataTable into the table of the same name on the caller's transaction: each row is logged and
' INSERTed into that table of the data source whose transaction is open (a rollback drops it).
Namespace TORTERIO.BLL
    Partial Public Class FMCommon
        Public Shared Sub BulkWriteDataTable(transaction As IDbTransaction, table As DataTable)
            Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(FMCommon))
            log.Info(String.Format("BULK INSERT {0}: {1} row(s)", table.TableName, table.Rows.Count))
            For Each row As DataRow In table.Rows
                log.Info(String.Format("BULK INSERT {0}: {1}", table.TableName, String.Join(", ", table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & "=" & Convert.ToString(row(c), Globalization.CultureInfo.InvariantCulture)))))
                If XMLStructure.TORTERIODataSource.InTransaction Is Nothing Then Continue For
                Dim insert As New InsertUpateManager(XMLStructure.TORTERIODataSource.InTransaction, table.TableName)
                table.Columns.Cast(Of DataColumn)().ToList().ForEach(Sub(c) insert.AddDataParameter(c.ColumnName, row(c)))
                insert.PerformInsert()
            Next
        End Sub
    End Class
End Namespace
