' Stand-in for the host platform's TORTERIO.BLL.Baudoku.BaudokuReportParam: the event parameter of a
' construction-documentation report request (creator, mail address, filters, paths), XML-serialized.
Namespace TORTERIO.BLL.Baudoku
    <Serializable>
    Partial Public Class BaudokuReportParam
        Public Property ErstellerID As Integer
        Public Property ErstellerName As String
        Public Property Email As String
        Public Property ReportPath As String
        Public Property TemplatePath As String
        Public Property FMSProjectIDs As New List(Of Integer)
        Public Property AuftragStatus As New List(Of Integer)
        Public Property MangelArtUIDs As New List(Of String)
    End Class
End Namespace
