' Data objects for a ticket-creation request. A root holds either a ticket or an issue directly,
' the issue carries ids, text and uploads, and a contact can be added next to the ticket's issue.
Namespace RedmineCreateTicketParametersObject


    ''' <summary>
    ''' Every nested object and the uploads list are created up front, so a fresh root can be filled
    ''' through ticket.issue.uploads without null checks.
    ''' </summary>
    Public Class RootObject
        Public Property ticket As New TicketObject
    End Class

    Public Class RootObject2
        Public Property issue As New IssueObject
    End Class

    Public Class TicketObject
        Public Property issue As New IssueObject
    End Class

    Public Class TicketObjectWithContact
        Inherits TicketObject
        Public Property contact As New ContactObject
    End Class


    Public Class IssueObject
        Public Property project_id As Integer
        Public Property tracker_id As Integer
        Public Property status_id As Integer
        Public Property priority_id As Integer
        Public Property subject As String
        Public Property description As String
        Public Property uploads As New List(Of Upload)
    End Class

    Public Class Upload
        Public Property token As String
        Public Property filename As String
        Public Property description As String
        Public Property content_type As String
    End Class

    Public Class ContactObject
        Public Property email As String
        Public Property first_name As String

    End Class
End Namespace
