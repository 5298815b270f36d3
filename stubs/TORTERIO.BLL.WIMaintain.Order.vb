' Stand-in for the host platform's maintenance instance event parameter (TORTERIO.BLL.WIMaintain):
' the fields the order activities read after the workflow deserializes it from EventParamNative.
Namespace TORTERIO.BLL
    <Serializable>
    Partial Public Class WIMaintain
        Public Property ID As Integer
        Public Property DefinitionName As String = ""
    End Class
End Namespace
