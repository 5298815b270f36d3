' Stand-in for the host platform's TORTERIO.BLL.EmailAnswer: the parameter of an "Email"/"Answer"
' event, a reply to a system mail (booking type, the answered event's UID, the answer text). It is
' stored as XmlSerializer XML in the event and read back by workflows through EventParamType.
Namespace TORTERIO.BLL
    Partial Public Class EmailAnswer
        Public Property Buchungsart As String
        Public Property EventUID As String
        Public Property Answer As String

        Public Sub New()
        End Sub

        Public Sub New(buchungsart As String, eventUID As String, answer As String)
            Me.Buchungsart = buchungsart : Me.EventUID = eventUID : Me.Answer = answer
        End Sub
    End Class
End Namespace
