' Stand-in for the host platform's TORTERIO.BLL.Documents comments: a comment on a document, defect
' or flow item (AssignType, AssignKey) with an optional attached file (Document). SaveComment stores
' it in T_DOC_COMMENT and a file with data in T_DOC_COMMENT_ATTACHMENT, as parameterised SQL through
' the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Documents

    Public Enum DocumentAssignType
        None = 0
        Dokument = 1
        Mangel = 2
        ToFlow = 3
    End Enum

    Partial Public Class Document
        Public Property ContextID As Integer
    End Class

    Partial Public Class Comment
        Public Property AssignKey As String
        Public Property AssignType As DocumentAssignType
        Public Property DatePosted As Date
        Public Property Message As String
        Public Property UserID As Integer
        Public Property Attachment As Document
    End Class

    Partial Public Class Comments

        Public Shared Sub SaveComment(ds As TORTERIODataSource, comment As Comment)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_COMMENT (ASSIGN_KEY, ASSIGN_TYPE, DATE_POSTED, MESSAGE, USER_ID) VALUES (@key, @type, @posted, @message, @user)",
                                ds.GetNewParameter("@key", comment.AssignKey), ds.GetNewParameter("@type", comment.AssignType.ToString()),
                                ds.GetNewParameter("@posted", comment.DatePosted), ds.GetNewParameter("@message", comment.Message),
                                ds.GetNewParameter("@user", comment.UserID))
            Dim file As Document = comment.Attachment
            If file IsNot Nothing AndAlso file.Data IsNot Nothing Then
                ds.ExcecuteNonQuery("INSERT INTO T_DOC_COMMENT_ATTACHMENT (ASSIGN_KEY, FILENAME, DATA, CONTEXT_ID, LABEL) VALUES (@key, @file, @data, @context, @label)",
                                    ds.GetNewParameter("@key", comment.AssignKey), ds.GetNewParameter("@file", file.SourceFile),
                                    ds.GetNewParameter("@data", file.Data), ds.GetNewParameter("@context", file.ContextID), ds.GetNewParameter("@label", file.Label))
            End If
        End Sub
    End Class

End Namespace
