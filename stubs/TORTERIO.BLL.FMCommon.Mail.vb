' Stand-in for the mail-queue members of the host platform's TORTERIO.BLL.FMCommon: queued mails are
' rows of T_PM_EMAIL (ID, PMEventId, EventId, WFId, EMailTo, EMailCC, EMailBCC, EMailFrom, EMailReply,
' Subject, Template, SMTPServer, SMTPPort, AutoSend, CRDATE), their parameters rows of
' T_PM_EMAIL_PARAM (MailID, Name, Value) and their attachments rows of T_PM_EMAIL_ATTACHMENT
' (MailID, Filename, FileData), written as parameterised SQL through the data source handed in.
' ReplaceUmlWithHTMLTags turns German umlauts and ß into HTML entities for real.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>Queues a mail and returns its new ID: one above the highest ID in T_PM_EMAIL.</summary>
        Public Shared Function InsertMail(ds As TORTERIODataSource, eventRowId As Integer, eventId As String, wfId As String,
                                          mailTo As String, mailCC As String, mailBCC As String, mailFrom As String, mailReply As String,
                                          subject As String, template As String, smtpServer As String, smtpPort As Integer, autoSend As Boolean) As Integer
            Dim id As Integer = GetMaxAutoIDFromTable(ds, "T_PM_EMAIL", "ID") + 1
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EMAIL (ID, PMEventId, EventId, WFId, EMailTo, EMailCC, EMailBCC, EMailFrom, EMailReply, Subject, Template, SMTPServer, SMTPPort, AutoSend, CRDATE) " &
                                "VALUES (@id, @pmeventid, @eventid, @wfid, @to, @cc, @bcc, @from, @reply, @subject, @template, @smtpserver, @smtpport, @autosend, @crdate)",
                                ds.GetNewParameter("@id", id), ds.GetNewParameter("@pmeventid", eventRowId), ds.GetNewParameter("@eventid", MailDbValue(eventId)),
                                ds.GetNewParameter("@wfid", MailDbValue(wfId)), ds.GetNewParameter("@to", MailDbValue(mailTo)), ds.GetNewParameter("@cc", MailDbValue(mailCC)),
                                ds.GetNewParameter("@bcc", MailDbValue(mailBCC)), ds.GetNewParameter("@from", MailDbValue(mailFrom)), ds.GetNewParameter("@reply", MailDbValue(mailReply)),
                                ds.GetNewParameter("@subject", MailDbValue(subject)), ds.GetNewParameter("@template", MailDbValue(template)),
                                ds.GetNewParameter("@smtpserver", MailDbValue(smtpServer)), ds.GetNewParameter("@smtpport", smtpPort),
                                ds.GetNewParameter("@autosend", autoSend), ds.GetNewParameter("@crdate", DateTime.Now))
            Return id
        End Function

        ''' <summary>Stores a name/value parameter (a #name# token for the template) of mail mailId.</summary>
        Public Shared Sub InsertMailParam(ds As TORTERIODataSource, mailId As Integer, name As String, value As String)
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EMAIL_PARAM (MailID, Name, Value) VALUES (@mailid, @name, @value)",
                                ds.GetNewParameter("@mailid", mailId), ds.GetNewParameter("@name", MailDbValue(name)), ds.GetNewParameter("@value", MailDbValue(value)))
        End Sub

        ''' <summary>Stores a file attachment of mail mailId.</summary>
        Public Shared Sub InsertMailAttachment(ds As TORTERIODataSource, mailId As Integer, fileName As String, data As Byte())
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EMAIL_ATTACHMENT (MailID, Filename, FileData) VALUES (@mailid, @filename, @filedata)",
                                ds.GetNewParameter("@mailid", mailId), ds.GetNewParameter("@filename", MailDbValue(fileName)),
                                ds.GetNewParameter("@filedata", If(data Is Nothing, CObj(DBNull.Value), data)))
        End Sub

        ''' <summary>Replaces ä ö ü Ä Ö Ü ß in text by their HTML entities (in place).</summary>
        Public Shared Sub ReplaceUmlWithHTMLTags(ByRef text As String)
            If text Is Nothing Then Return
            For Each p In {"ä|&auml;", "ö|&ouml;", "ü|&uuml;", "Ä|&Auml;", "Ö|&Ouml;", "Ü|&Uuml;", "ß|&szlig;"}
                text = text.Replace(p.Substring(0, 1), p.Substring(2))
            Next
        End Sub

        Private Shared Function MailDbValue(value As String) As Object
            Return If(value Is Nothing, CObj(DBNull.Value), value)
        End Function
    End Class

End Namespace
