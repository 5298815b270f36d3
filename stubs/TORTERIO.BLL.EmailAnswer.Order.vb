' Stand-in for the host platform's mail answer event parameter (TORTERIO.BLL.EmailAnswer); CreateAuftrag
' only asks whether the workflow's parameter is one.
Namespace TORTERIO.BLL
    <Serializable>
    Partial Public Class EmailAnswer
    End Class
End Namespace
