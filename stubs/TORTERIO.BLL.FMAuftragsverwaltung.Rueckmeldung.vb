' Stand-in for the host platform's order layer TORTERIO.BLL.FMAuftragsverwaltung, the members the
' contractor-feedback jobs call: orders (ATV_Auftrag), their positions (ATV_Auftrag rows with the
' order as ParentID), status texts (ATV_Status) and the order mails awaiting acceptance or an
' answer (ATV_MailSend: AtvId, AnswerId, IsAccepted, IsAnswered). Reads and marks are
' parameterised statements through the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FMAuftragsverwaltung
        Public Shared Function GetUnAcceptedATV(ds As TORTERIODataSource) As DataTable
            Return MailSends(ds.RunQuery("SELECT AnswerId, AtvId, IsAccepted FROM ATV_MailSend WHERE ISNULL(IsAccepted, 0) = 0"))
        End Function

        Public Shared Function GetUnAnsweredATV(ds As TORTERIODataSource) As DataTable
            Return MailSends(ds.RunQuery("SELECT AnswerId, AtvId, IsAnswered FROM ATV_MailSend WHERE ISNULL(IsAnswered, 0) = 0"))
        End Function

        Public Shared Sub UpdateAtvMailSendIsAccepted(ds As TORTERIODataSource, answerId As Guid, value As Boolean)
            ds.ExcecuteNonQuery("UPDATE ATV_MailSend SET IsAccepted = @value WHERE AnswerId = @answer", ds.GetNewParameter("@value", value), ds.GetNewParameter("@answer", answerId))
        End Sub

        Public Shared Sub UpdateAtvMailSendIsAnswered(ds As TORTERIODataSource, answerId As Guid, value As Boolean)
            ds.ExcecuteNonQuery("UPDATE ATV_MailSend SET IsAnswered = @value WHERE AnswerId = @answer", ds.GetNewParameter("@value", value), ds.GetNewParameter("@answer", answerId))
        End Sub

        ''' <summary>The order with that ID, or Nothing.</summary>
        Public Shared Function GetAuftragFromID(ds As TORTERIODataSource, id As Integer) As DataRowView
            Dim t As DataTable = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ID = @id", ds.GetNewParameter("@id", id))
            Return If(t.Rows.Count = 0, Nothing, t.DefaultView(0))
        End Function

        Public Shared Function GetStatusByNum(ds As TORTERIODataSource, statusNum As Integer) As String
            Dim r As DataRow = ds.GetFirstRow("SELECT StatusNum, Bezeichnung FROM ATV_Status WHERE StatusNum = @num", ds.GetNewParameter("@num", statusNum))
            Return If(r Is Nothing, String.Empty, r("Bezeichnung").ToString())
        End Function

        ''' <summary>The positions of the order: the ATV_Auftrag rows whose ParentID is the order.</summary>
        Public Shared Function GetPositions(ds As TORTERIODataSource, atvId As String) As DataTable
            Return ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ParentID = @id", ds.GetNewParameter("@id", atvId))
        End Function

        ''' <summary>The mails, typed as the database gives them (AnswerId a uniqueidentifier).</summary>
        Private Shared Function MailSends(mails As DataTable) As DataTable
            Dim result As New DataTable("ATV_MailSend")
            result.Columns.Add("AnswerId", GetType(Guid))
            result.Columns.Add("AtvId", GetType(Integer))
            For Each r As DataRow In mails.Rows
                result.Rows.Add(New Guid(r("AnswerId").ToString()), CInt(r("AtvId")))
            Next
            Return result
        End Function
    End Class
End Namespace
