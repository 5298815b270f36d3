' Stand-in for the host platform's TORTERIO.NET.POP3.EMail: a mail read by POP3Client (its POP3
' unique id and its text body, or the HTML body when it has no text part).
Namespace TORTERIO.NET.POP3
    Partial Public Class EMail
        Public Property UniqueID As String
        Public Property Body As String
    End Class
End Namespace
