' Stand-in for the host platform's TORTERIO.BLL.Auftrag (work order event parameter): its ID.
Namespace TORTERIO.BLL
    Partial Public Class Auftrag
        Public Property ID As Integer
    End Class
End Namespace
