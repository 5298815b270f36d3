' Stand-in for the host platform's appointment event parameter TORTERIO.BLL.PM.Parameters.Termin
' (plain data).
Namespace TORTERIO.BLL.PM.Parameters

    <Serializable()>
    Partial Public Class Termin
        Public Property ID As String
        Public Property Bezeichnung As String
        Public Property Bereich As String
        Public Property SubBereich As String
        Public Property RefID As Object
        Public Property RKVID As String
        Public Property TerminDT As String
        Public Property ErledigungsDT As String

        Public Sub New()
        End Sub

        Public Sub New(id As String, bezeichnung As String, bereich As String, subBereich As String, refId As Object, rkvId As String, terminDT As String)
            Me.ID = id : Me.Bezeichnung = bezeichnung : Me.Bereich = bereich : Me.SubBereich = subBereich
            Me.RefID = refId : Me.RKVID = rkvId : Me.TerminDT = terminDT
        End Sub
    End Class

End Namespace
