' Stand-in for the host platform's work order event parameter (TORTERIO.BLL.Auftrag): the fields the
' order activities read after the workflow deserializes it (XmlSerializer) from EventParamNative.
Namespace TORTERIO.BLL
    Partial Public Class Auftrag
        Public Property ID As Integer
        Public Property Kurztitel As String = ""
        Public Property Auftraggeber As String = ""
        Public Property Bearbeiter As String = ""
        Public Property Endedatum As String = ""
        Public Property StatusNum As Integer
    End Class
End Namespace
