' Stand-in for the host platform's POP3 client TORTERIO.NET.POP3.POP3Client: hands on to MailKit's
' Pop3Client (the real package). Login connects and signs in (False, with the reason logged, when the
' server can't be reached or refuses the login); mails are addressed by their POP3 unique id (UIDL);
' deletions take effect when Quit ends the session.
Imports MailKit.Security

Namespace TORTERIO.NET.POP3

    Partial Public Class POP3Client
        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(POP3Client))
        Private ReadOnly m_Server As String, m_User As String, m_Password As String, m_Port As Short
        Private ReadOnly m_Client As New MailKit.Net.Pop3.Pop3Client()
        Private m_Uids As IList(Of String) ' the session's unique ids in message order (fixed until Quit)

        Public Sub New(server As String, user As String, password As String, port As Short)
            m_Server = server : m_User = user : m_Password = password : m_Port = port
        End Sub

        Public Function Login() As Boolean
            Try
                m_Client.Connect(m_Server, m_Port, SecureSocketOptions.Auto)
                m_Client.Authenticate(m_User, m_Password)
                Log.Info(String.Format("POP3 {0}:{1} user {2}: {3} mail(s)", m_Server, m_Port, m_User, m_Client.Count))
                Return True
            Catch ex As Exception
                Log.Warn(String.Format("POP3 login at {0}:{1} as {2} failed: {3}", m_Server, m_Port, m_User, ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>One EMail per mail in the mailbox; with headersOnly the body stays empty.</summary>
        Public Function GetMailList(headersOnly As Boolean) As ArrayList
            Dim list As New ArrayList()
            For Each uid As String In Uids()
                list.Add(If(headersOnly, New EMail With {.UniqueID = uid, .Body = ""}, RetrieveMail(uid)))
            Next
            Return list
        End Function

        Public Function RetrieveMail(uniqueID As String) As EMail
            Dim message As MimeKit.MimeMessage = m_Client.GetMessage(IndexOf(uniqueID))
            Return New EMail With {.UniqueID = uniqueID, .Body = If(message.TextBody, If(message.HtmlBody, ""))}
        End Function

        Public Sub DeleteMail(uniqueID As String)
            m_Client.DeleteMessage(IndexOf(uniqueID))
            Log.Info("POP3 delete " & uniqueID)
        End Sub

        Public Sub Quit()
            If m_Client.IsConnected Then m_Client.Disconnect(True)
        End Sub

        Private Function IndexOf(uniqueID As String) As Integer
            Dim index As Integer = Uids().IndexOf(uniqueID)
            If index < 0 Then Throw New ArgumentException("No mail with unique id " & uniqueID)
            Return index
        End Function

        Private Function Uids() As IList(Of String)
            If m_Uids Is Nothing Then m_Uids = m_Client.GetMessageUids()
            Return m_Uids
        End Function
    End Class

End Namespace
