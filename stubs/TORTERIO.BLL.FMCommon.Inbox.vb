' Stand-in for the inbox members of the host platform's TORTERIO.BLL.FMCommon: received mails are
' rows of T_PM_EMAIL_INBOX (ID, Subject, From, To, CC, Body, BodyPlainText, Received), handled ones
' are listed in T_PM_EMAIL_INBOX_HANDLED (EMAIL_ID, HANDLED_DATE), both read from the data source
' handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The inbox mails whose ID is not listed as handled.</summary>
        Public Shared Function SelectUnhandledInboxMails(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT * FROM T_PM_EMAIL_INBOX WHERE ID NOT IN (SELECT EMAIL_ID FROM T_PM_EMAIL_INBOX_HANDLED)")
        End Function
    End Class

End Namespace
