' Stand-in for the host platform's TORTERIO.BLL.EMExtEParam (the energy-management event parameter):
' the mail jobs only hand it on to the mail queue.
Namespace TORTERIO.BLL

    <Serializable()>
    Partial Public Class EMExtEParam
    End Class

End Namespace
