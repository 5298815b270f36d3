' Stand-in for the host platform's TORTERIO.PM.Runtime.ClientInterface.PMEMail (mails of the process
' management): CreateEmail queues a mail through the FMCommon mail queue stand-in (T_PM_EMAIL with
' the mail key in EventId, its parameters in T_PM_EMAIL_PARAM: the tag data, the public properties
' of the event parameter and "text"); EmailExists asks T_PM_EMAIL for a mail of that key.
Imports System.Collections.Specialized
Imports System.Reflection
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Namespace TORTERIO.PM.Runtime.ClientInterface

    Partial Public Class PMEMail

        ''' <summary>Queues a mail for the event eventId under the key mailKey and returns its ID. The
        ''' SMTP login is not stored in the queue.</summary>
        Public Shared Function CreateEmail(ds As TORTERIODataSource, mailTo As String, mailCC As String, mailBCC As String, mailFrom As String,
                                           smtpServer As String, smtpPort As String, smtpUser As String, smtpPass As String,
                                           attachments As Dictionary(Of String, Byte()), param As Object, tagData As NameValueCollection,
                                           eventId As String, mailKey As String, autoSend As Boolean,
                                           subject As String, template As String, text As String) As Integer
            Dim ev As DataRow = PMClient.GetEventRow(ds, eventId)
            Dim eventRowId As Integer = 0, wfId As String = ""
            If ev IsNot Nothing Then
                If ev.Table.Columns.Contains("ID") Then eventRowId = CInt(Val(Convert.ToString(ev("ID"))))
                If ev.Table.Columns.Contains("WFId") Then wfId = Convert.ToString(ev("WFId"))
            End If
            Dim id As Integer = FMCommon.InsertMail(ds, eventRowId, mailKey, wfId, mailTo, mailCC, mailBCC, mailFrom, "", subject, template,
                                                    smtpServer, CInt(Val(smtpPort)), autoSend)
            Dim written As New List(Of String)
            If tagData IsNot Nothing Then
                For Each k As String In tagData.AllKeys.Where(Function(n) n IsNot Nothing)
                    FMCommon.InsertMailParam(ds, id, k, tagData(k))
                    written.Add(k.ToLower())
                Next
            End If
            If param IsNot Nothing Then
                For Each p As PropertyInfo In param.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public).Where(Function(q) q.CanRead AndAlso q.GetIndexParameters().Length = 0)
                    If Not written.Contains(p.Name.ToLower()) Then
                        FMCommon.InsertMailParam(ds, id, p.Name, Convert.ToString(p.GetValue(param, Nothing)))
                        written.Add(p.Name.ToLower())
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(text) AndAlso Not written.Contains("text") Then FMCommon.InsertMailParam(ds, id, "text", text)
            If attachments IsNot Nothing Then
                For Each a In attachments
                    FMCommon.InsertMailAttachment(ds, id, a.Key, a.Value)
                Next
            End If
            log4net.LogManager.GetLogger(GetType(PMEMail)).Info(String.Format("Mail {0} queued to {1} (key {2}): {3}", id, mailTo, mailKey, subject))
            Return id
        End Function

        ''' <summary>Whether a mail of key mailKey has been queued.</summary>
        Public Shared Function EmailExists(ds As TORTERIODataSource, mailKey As String) As Boolean
            Dim t As DataTable = ds.RunQuery("SELECT ID, EventId FROM T_PM_EMAIL WHERE EventId=@key", ds.GetNewParameter("@key", If(mailKey, "")))
            Return t.Columns.Contains("EventId") AndAlso t.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(Convert.ToString(r("EventId")), mailKey, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
