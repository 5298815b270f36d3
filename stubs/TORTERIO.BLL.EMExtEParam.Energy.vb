' Stand-in for the host platform's TORTERIO.BLL.EMExtEParam: the event parameter of an external
' energy-data entry (year, EBB id, level), serialized as XML into the event.
Namespace TORTERIO.BLL
    Partial Public Class EMExtEParam
        Public Property Year As Integer

        Public Sub New()
        End Sub

        Public Sub New(year As Integer, ebbId As Integer, level As Integer)
            Me.Year = year
            Me.EBBID = ebbId
            Me.Level = level
        End Sub
    End Class
End Namespace
