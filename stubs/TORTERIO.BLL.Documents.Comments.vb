' Stand-in for the host platform's TORTERIO.BLL.Documents comments: a comment attached to a
' document, defect or flow (AssignType, AssignKey); SaveComment stores it in T_DOC_COMMENT as
' parameterised SQL through the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    Public Enum DocumentAssignType
        None = 0
        Dokument = 1
        Mangel = 2
    End Enum

    Partial Public Class Comment
        Public Property AssignKey As String
        Public Property AssignType As DocumentAssignType
        Public Property DatePosted As Date
        Public Property Message As String
        Public Property UserID As Integer
    End Class

    Partial Public Class Comments

        Public Shared Sub SaveComment(ds As TORTERIODataSource, comment As Comment)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_COMMENT (ASSIGN_KEY, ASSIGN_TYPE, DATE_POSTED, MESSAGE, USER_ID) VALUES (@key, @type, @posted, @message, @user)",
                                ds.GetNewParameter("@key", comment.AssignKey), ds.GetNewParameter("@type", comment.AssignType.ToString()),
                                ds.GetNewParameter("@posted", comment.DatePosted), ds.GetNewParameter("@message", comment.Message),
                                ds.GetNewParameter("@user", comment.UserID))
        End Sub
    End Class

End Namespace
