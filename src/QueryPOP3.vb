Imports System.Workflow.ComponentModel

Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Design
Imports System.Xml
Imports RKVView.BLL
Imports TORTERIO.NET
Imports TORTERIO.NET.POP3
Imports log4net

''' <summary>
''' Polls a POP3 mailbox whose server, port and credentials come from app settings, and turns marked
''' reply mails into workflow events. Execute logs in, fetches each listed message in full and hands
''' its body to CheckMessage. A message is deleted from the server only when CheckMessage returns
''' True, so unrecognised mail stays for later runs. A failure on one message is logged and the loop
''' goes on, while a failure outside the loop is logged and rethrown. If the configuration service
''' is missing or login fails, the activity simply closes.
''' </summary>
<Serializable>
Public Class QueryPOP3
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Not serialized, so after the activity is restored it can be Nothing; the outer handler
    ''' re-creates it before logging.
    ''' </summary>
    <NonSerialized()>
    Friend Log As log4net.ILog
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Try
            Dim DCS As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
            If DCS IsNot Nothing Then

                Dim DS As TORTERIO.XMLStructure.TORTERIODataSource = DCS.GetOrCreateDatasource("FM")

                Me.Log = LogManager.GetLogger(GetType(SendMail))

                Dim server As String = WorkflowHelper.GetAppSetting("POP3Server")
                Dim port As String = WorkflowHelper.GetAppSetting("POP3Port")
                Dim pop3user As String = WorkflowHelper.GetAppSetting("POP3User")
                Dim pop3pass As String = WorkflowHelper.GetAppSetting("POP3Pass")

                ' The port setting is converted to Short here, so a missing or non-numeric value
                ' throws into the outer Catch.
                Dim pop As New TORTERIO.NET.POP3.POP3Client(server, pop3user, pop3pass, CType(port, Short))

                If pop.Login Then
                    ' The list entries serve only for their UniqueID; each full message is fetched
                    ' inside the loop.
                    Dim MailList As System.Collections.ArrayList = pop.GetMailList(True)
                    For Each mail As EMail In MailList
                        Try
                            mail = pop.RetrieveMail(mail.UniqueID)
                            ' Only messages that CheckMessage handled are deleted; the rest remain
                            ' on the server.
                            If CheckMessage(DS, mail.Body) Then
                                pop.DeleteMail(mail.UniqueID)
                            End If
                        Catch ex As Exception
                            ' Logged per message so one bad mail does not stop the remaining ones.
                            Me.Log.Error(ex.ToString, ex)
                        End Try
                    Next
                    pop.Quit()
                End If
            End If
            Return ActivityExecutionStatus.Closed
        Catch ex As Exception
            ' The logger may still be unset if the failure happened before it was assigned.
            If Me.Log Is Nothing Then Me.Log = LogManager.GetLogger(GetType(SendMail))
            Me.Log.Error(ex.ToString, ex)
            ' Rethrown so the runtime sees the fault instead of a Closed status.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Example: a body with "&lt;&lt;Done&gt;&gt;" and "&lt;TORTERIO&gt;ABC:42&lt;/TORTERIO&gt;"
    ''' gives charter "ABC", guid "42" and entity "Done", raises the event and returns True.
    ''' </summary>
    Private Function CheckMessage(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal Message As String) As Boolean
        Try
            If Message.Contains("<<") AndAlso Message.Contains("<TORTERIO>") Then
                ' The offset of 10 is the length of the opening tag, so the substring is the text
                ' between the opening and closing tags.
                Dim messageID As String = Message.Substring(Message.IndexOf("<TORTERIO>") + 10, Message.IndexOf("</TORTERIO>") - (Message.IndexOf("<TORTERIO>") + 10))
                ' Removes "=" and CRLF, which undoes quoted-printable soft line breaks that can
                ' split the ID across lines.
                messageID = messageID.Replace("=", "").Replace(vbCrLf, "")
                Dim bucharter As String = messageID.Split(CChar(":"))(0)
                ' Without a colon this index is out of range, and the exception ends in a False
                ' result.
                Dim guid As String = messageID.Split(CChar(":"))(1)
                ' The entity is the text between the first "<<" and the first ">>".
                Dim entity As String = Message.Substring(Message.IndexOf("<<") + 2, Message.IndexOf(">>") - (Message.IndexOf("<<") + 2))
                Dim ans As New TORTERIO.BLL.EmailAnswer(bucharter, guid, entity)
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, "Email", "Answer", bucharter, ans, 0)
                Return True
            End If
        Catch ex As Exception
            'Nix tun da Antwort nicht dabei
        End Try
        ' Reached when the markers are absent or parsing threw.
        Return False
    End Function

End Class
