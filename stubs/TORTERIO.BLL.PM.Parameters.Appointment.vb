' Stand-in for the host platform's room-booking event parameter (TORTERIO.BLL.PM.Parameters.Appointment),
' deserialized from a workflow's EventParamNative. Members are added where activities use them.
Namespace TORTERIO.BLL.PM.Parameters
    <Serializable>
    Partial Public Class Appointment
    End Class
End Namespace
