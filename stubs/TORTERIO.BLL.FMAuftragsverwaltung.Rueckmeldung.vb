' Stand-in for the host platform's order layer TORTERIO.BLL.FMAuftragsverwaltung, the members the
' contractor-feedback jobs call: orders (ATV_Auftrag), their positions (ATV_Positionen), status
' texts (ATV_Status) and the order mails awaiting acceptance or an answer (ATV_MailSend: AtvId,
' AnswerId, IsAccepted, IsAnswered). Reads pick the matching rows of the data source's answer;
' saves are parameterised UPDATEs of the changed columns (INSERT for a new row).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FMAuftragsverwaltung
        Public Shared Function GetUnAcceptedATV(ds As TORTERIODataSource) As DataTable
            Return Pick(ds.RunQuery("SELECT AnswerId, AtvId, IsAccepted FROM ATV_MailSend WHERE ISNULL(IsAccepted, 0) = 0"), Function(r) Not Flag(r, "IsAccepted"))
        End Function

        Public Shared Function GetUnAnsweredATV(ds As TORTERIODataSource) As DataTable
            Return Pick(ds.RunQuery("SELECT AnswerId, AtvId, IsAnswered FROM ATV_MailSend WHERE ISNULL(IsAnswered, 0) = 0"), Function(r) Not Flag(r, "IsAnswered"))
        End Function

        Public Shared Sub UpdateAtvMailSendIsAccepted(ds As TORTERIODataSource, answerId As Guid, value As Boolean)
            ds.ExcecuteNonQuery("UPDATE ATV_MailSend SET IsAccepted = @value WHERE AnswerId = @answer", ds.GetNewParameter("@value", value), ds.GetNewParameter("@answer", answerId))
        End Sub

        Public Shared Sub UpdateAtvMailSendIsAnswered(ds As TORTERIODataSource, answerId As Guid, value As Boolean)
            ds.ExcecuteNonQuery("UPDATE ATV_MailSend SET IsAnswered = @value WHERE AnswerId = @answer", ds.GetNewParameter("@value", value), ds.GetNewParameter("@answer", answerId))
        End Sub

        ''' <summary>The order with that ID, or Nothing.</summary>
        Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, id As Integer) As DataRowView
            Dim t As DataTable = Pick(ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ID = @id", ds.GetNewParameter("@id", id)), Function(r) CInt(r("ID")) = id)
            Return If(t.Rows.Count = 0, Nothing, t.DefaultView(0))
        End Function

        Public Shared Function GetStatusByNum(ds As TORTERIODataSource, statusNum As Integer) As String
            Dim t As DataTable = Pick(ds.RunQuery("SELECT StatusNum, Bezeichnung FROM ATV_Status WHERE StatusNum = @num", ds.GetNewParameter("@num", statusNum)), Function(r) CInt(r("StatusNum")) = statusNum)
            Return If(t.Rows.Count = 0, String.Empty, t.Rows(0)("Bezeichnung").ToString())
        End Function

        ''' <summary>The positions of the order.</summary>
        Public Shared Function GetPositions(ds As TORTERIODataSource, atvId As String) As DataTable
            Return Pick(ds.RunQuery("SELECT * FROM ATV_Positionen WHERE AuftragID = @id", ds.GetNewParameter("@id", atvId)), Function(r) r("AuftragID").ToString() = atvId)
        End Function

        ''' <summary>Saves an order or position row into its table; returns its ID (a new one for a new row).</summary>
        Public Shared Function SaveAuftrag(ds As TORTERIODataSource, row As DataRow, userId As Integer) As Integer
            Dim table As String = If(String.IsNullOrEmpty(row.Table.TableName), "ATV_Auftrag", row.Table.TableName)
            Dim manager As New InsertUpateManager(ds, table)
            If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Detached Then
                Dim ids As DataTable = ds.RunQuery("SELECT MAX(ID) FROM " & table)
                Dim id As Integer = 1 + If(ids.Columns.Contains("ID"), ids.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).DefaultIfEmpty(0).Max(), 0)
                row("ID") = id
                For Each c As DataColumn In row.Table.Columns
                    If Not IsDBNull(row(c)) Then manager.AddDataParameter(c.ColumnName, row(c))
                Next
                manager.PerformMode(InsertUpateManager.Mode.INSERT, True, userId)
                Return id
            End If
            For Each c As DataColumn In row.Table.Columns
                If row.RowState = DataRowState.Modified AndAlso Not Equals(row(c, DataRowVersion.Original), row(c, DataRowVersion.Current)) Then manager.AddDataParameter(c.ColumnName, row(c))
            Next
            If manager.DataParameters.Count > 0 Then
                manager.AddWhereParameter("ID", row("ID"))
                manager.PerformMode(InsertUpateManager.Mode.UPDATE, True, userId)
            End If
            Return CInt(row("ID"))
        End Function

        Private Shared Function Flag(r As DataRow, column As String) As Boolean
            Return r.Table.Columns.Contains(column) AndAlso Not IsDBNull(r(column)) AndAlso CBool(r(column))
        End Function

        ''' <summary>A table of the rows that match (the data source answers with the whole table).</summary>
        Private Shared Function Pick(all As DataTable, match As Func(Of DataRow, Boolean)) As DataTable
            Dim result As DataTable = all.Clone()
            If all.Columns.Count > 0 Then
                For Each r As DataRow In all.Rows
                    If match(r) Then result.ImportRow(r)
                Next
            End If
            Return result
        End Function
    End Class
End Namespace
