' Stand-in for the host platform's TORTERIO.BLL.MContainer, the container workflows keep their
' TagData in: made from the workflow's TagData (a NameValueCollection), whose entries it holds.
Imports System.Collections.Specialized

Namespace TORTERIO.BLL
    Partial Public Class MContainer
        Public ReadOnly Property Values As New NameValueCollection()

        Public Shared Widening Operator CType(values As NameValueCollection) As MContainer
            If values Is Nothing Then Return Nothing
            Dim c As New MContainer()
            c.Values.Add(values)
            Return c
        End Operator
    End Class
End Namespace
