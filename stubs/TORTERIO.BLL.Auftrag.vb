' Stand-in for the host platform's work order (TORTERIO.BLL.Auftrag), the event parameter that
' workflows deserialize from EventParamNative. Members are added where activities use them.
Namespace TORTERIO.BLL
    <Serializable>
    Partial Public Class Auftrag
    End Class
End Namespace
