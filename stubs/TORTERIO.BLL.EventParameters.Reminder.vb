' Stand-ins for the host platform's event parameter classes that workflows deserialize from
' EventParamNative (XmlSerializer): the appointment (Termin) and the energy-accounting reminder.
Namespace TORTERIO.BLL.PM.Parameters
    Partial Public Class Termin
    End Class
End Namespace

Namespace TORTERIO.BLL
    Partial Public Class EMExtEParam
        Public Property EBBID As Integer
        Public Property Level As Integer
    End Class
End Namespace
