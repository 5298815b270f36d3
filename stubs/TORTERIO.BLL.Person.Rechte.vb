' Stand-in for the host platform's TORTERIO.BLL.Person: the event parameter of a rights event for a
' person (absence, exit, retirement dates and old/new department), serialized as XML into the event.
Namespace TORTERIO.BLL
    <Serializable>
    Partial Public Class Person
        Public Property PNR As String
        Public Property oldDST As String
        Public Property newDST As String
        Public Property ABWVON As String
        Public Property ABWBIS As String
        Public Property AUSDAT As String
        Public Property PENSDT As String

        Public Sub New()
        End Sub

        Public Sub New(pnr As String, oldDst As String, newDst As String, abwVon As String, abwBis As String, ausDat As String, pensDt As String)
            Me.PNR = pnr
            Me.oldDST = oldDst
            Me.newDST = newDst
            Me.ABWVON = abwVon
            Me.ABWBIS = abwBis
            Me.AUSDAT = ausDat
            Me.PENSDT = pensDt
        End Sub
    End Class
End Namespace
