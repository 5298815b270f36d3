''' <summary>
''' Exception deriving from ArgumentException that carries only the message passed to its
''' constructor.
''' </summary>
Public Class EMailToEmptyException
    Inherits ArgumentException

    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub

End Class
