' Stand-in for the members of the host platform's TORTERIO.BLL.FMCommon that the outgoing mail jobs
' call, all asking the data source handed in:
' - persons: users ixuser (ID, PNR), virtual persons through FMPersonVirtuelle, mail deputies
'   T_PM_EMAIL_SUBSTITUTE (EMail, Substitute);
' - the mail queue T_PM_EMAIL (pending = AutoSend set, no SendDate, no FaultDate), its parameters
'   T_PM_EMAIL_PARAM (MailID, Name, Value; the value of parameter "DocIDs" lists ixDoc ids) and
'   attachments T_PM_EMAIL_ATTACHMENT (MailID, Filename, FileData base64).
' Updates are parameterised statements through the data source; the date helpers work for real.
' (E-mail addresses, departments, offices, IsSomething, ExistsDbObject, ToX14DateNulled, UpdateMailSend and
' the environmental register: FMCommon.Persons.vb, FMCommon.Responsibles.vb, Checks.vb, Maintenance.vb, Cycles.vb.)
Imports System.Collections.Specialized
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ' ---- persons ----

        ''' <summary>The user id (ixuser.ID) of the person pnr, 0 when there is none.</summary>
        Public Shared Function GetUIDbyPNR(ds As TORTERIODataSource, pnr As String) As Integer
            Dim row As DataRow = ds.GetFirstRow("SELECT ID, PNR FROM ixuser WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "")))
            Return If(row Is Nothing, 0, CInt(Val(Convert.ToString(row("ID")))))
        End Function

        ''' <summary>The ";"-list pnrs with every virtual person replaced by its real persons.</summary>
        Public Shared Function ResolvePnrs(ds As TORTERIODataSource, pnrs As String) As String
            Dim ids As New HashSet(Of String)
            Dim result As New List(Of String)
            For Each pnr In MjSplit(pnrs)
                ids.Clear()
                FMPersonVirtuelle.GetZuweisungRealePersonen(ds, pnr, True, 0, ids)
                If ids.Count = 0 Then ids.Add(pnr) ' a real person
                result.AddRange(ids.Where(Function(i) Not result.Contains(i)))
            Next
            Return String.Join(";", result)
        End Function

        ' ---- the mail queue ----

        ''' <summary>The queued mails released for sending (AutoSend set) and neither sent nor failed,
        ''' with the columns the sender reads (GroupEmails as Boolean; "" or False where the row has none).</summary>
        Public Shared Function GetMailToSend(ds As TORTERIODataSource) As DataTable
            Dim t As DataTable = MjColumns(ds.RunQuery("SELECT * FROM T_PM_EMAIL WHERE AutoSend=1 AND SendDate IS NULL AND FaultDate IS NULL"),
                                           "ID", "EmailTo", "EMailCC", "EMailBCC", "EMailFrom", "EMailReply", "Subject", "Template", "SMTPServer", "SMTPPort", "EventId", "Bereich", "AutoSend", "SendDate", "FaultDate")
            If t.Columns.Contains("GroupEmails") AndAlso t.Columns("GroupEmails").DataType IsNot GetType(Boolean) Then t.Columns("GroupEmails").ColumnName = "GroupEmailsText"
            If Not t.Columns.Contains("GroupEmails") Then t.Columns.Add("GroupEmails", GetType(Boolean)) ' a bit column
            If t.Columns.Contains("GroupEmailsText") Then
                For Each r As DataRow In t.Rows
                    r("GroupEmails") = IsTrue(r("GroupEmailsText"))
                Next
                t.Columns.Remove("GroupEmailsText")
            End If
            For Each r As DataRow In t.Rows
                For Each c As DataColumn In t.Columns
                    If IsDBNull(r(c)) Then r(c) = If(c.DataType Is GetType(Boolean), CObj(False), "")
                Next
            Next
            Return t
        End Function

        Public Shared Sub SetMailSendDate(ds As TORTERIODataSource, mailId As Integer)
            ds.ExcecuteNonQuery("UPDATE T_PM_EMAIL SET SendDate=@date WHERE ID=@id", ds.GetNewParameter("@date", DateTime.Now), ds.GetNewParameter("@id", mailId))
        End Sub

        Public Shared Sub SetMailFaultDate(ds As TORTERIODataSource, mailId As Integer, message As String)
            ds.ExcecuteNonQuery("UPDATE T_PM_EMAIL SET FaultDate=@date, ErrorMessage=@message WHERE ID=@id",
                                ds.GetNewParameter("@date", DateTime.Now), ds.GetNewParameter("@message", If(message, "")), ds.GetNewParameter("@id", mailId))
        End Sub

        ''' <summary>The parameters (Name, Value) of mail mailId.</summary>
        Public Shared Function GetMailParams(ds As TORTERIODataSource, mailId As Integer) As DataTable
            Return MjColumns(ds.RunQuery("SELECT MailID, Name, Value FROM T_PM_EMAIL_PARAM WHERE MailID=@mailid", ds.GetNewParameter("@mailid", mailId)), "Name", "Value")
        End Function

        ''' <summary>The rows of parameter "DocIDs" of mail mailId; Value is a ";"-list of document ids.</summary>
        Public Shared Function GetMailAttachmentsDocIDs(ds As TORTERIODataSource, mailId As Integer) As DataTable
            Return MjColumns(ds.RunQuery("SELECT MailID, Name, Value FROM T_PM_EMAIL_PARAM WHERE MailID=@mailid AND Name=@name",
                                         ds.GetNewParameter("@mailid", mailId), ds.GetNewParameter("@name", "DocIDs")), "Name", "Value")
        End Function

        ''' <summary>The stored attachments (Filename, FileData as bytes) of mail mailId.</summary>
        Public Shared Function GetMailAttachments(ds As TORTERIODataSource, mailId As Integer) As DataTable
            Dim t As DataTable = MjColumns(ds.RunQuery("SELECT MailID, Filename, FileData FROM T_PM_EMAIL_ATTACHMENT WHERE MailID=@mailid", ds.GetNewParameter("@mailid", mailId)), "Filename", "FileData")
            Dim result As New DataTable("T_PM_EMAIL_ATTACHMENT")
            result.Columns.Add("Filename", GetType(String))
            result.Columns.Add("FileData", GetType(Byte()))
            For Each r As DataRow In t.Rows
                Dim data As Object = r("FileData")
                result.Rows.Add(r("Filename"), If(TypeOf data Is Byte(), data, Convert.FromBase64String(Convert.ToString(data))))
            Next
            Return result
        End Function

        ''' <summary>The deputy's address for mail (T_PM_EMAIL_SUBSTITUTE), "" when there is none.</summary>
        Public Shared Function GetEmailSubstituteFromEmail(ds As TORTERIODataSource, mail As String) As String
            Dim row As DataRow = ds.GetFirstRow("SELECT EMail, Substitute FROM T_PM_EMAIL_SUBSTITUTE WHERE EMail=@email", ds.GetNewParameter("@email", If(mail, "")))
            Return If(row Is Nothing OrElse Not row.Table.Columns.Contains("Substitute"), "", Convert.ToString(row("Substitute")))
        End Function

        ''' <summary>The table with every given column (text where the data have none).</summary>
        Private Shared Function MjColumns(t As DataTable, ParamArray columns As String()) As DataTable
            For Each c In columns.Where(Function(name) Not t.Columns.Contains(name))
                t.Columns.Add(c, GetType(String))
            Next
            Return t
        End Function

        ' ---- environmental legal register ----

        ''' <summary>The item's Bearbeiter (handlers), as GetCatVerantwortung(ds, id, False) of
        ''' FMCommon.Cycles.vb gives them.</summary>
        Public Shared Function GetCatVerantwortung(ds As TORTERIODataSource, itemId As Integer) As String
            Return GetCatVerantwortung(ds, itemId, False)
        End Function

        ' ---- values and dates ----

        Public Shared Function ToX8Date(value As DateTime) As String
            Return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FromX8Date(value As Object) As DateTime
            Return DateTime.ParseExact(Left(Convert.ToString(value), 8), "yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The date as dd.MM.yyyy.</summary>
        Public Shared Function ToReadableDate(value As DateTime) As String
            Return value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        End Function

        ' ---- helpers ----

        Private Shared Function MjSplit(list As String) As List(Of String)
            Return If(list, "").Split(";"c, ","c).Select(Function(p) p.Trim()).Where(Function(p) p <> "").ToList()
        End Function
    End Class

End Namespace
