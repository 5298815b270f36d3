' Stand-in for the host platform's TORTERIO.BLL.WIMaintain: the maintenance-instance event parameter
' that maintenance workflows deserialize from EventParamNative (XML).
Namespace TORTERIO.BLL
    <Serializable>
    Partial Public Class WIMaintain
        Public Property ID As Integer
        Public Property Comment As String
        Public Property DefinitionName As String
        Public Property DefinitionTypeName As String
        Public Property ElementName As String
        Public Property FullElementName As String
        Public Property AssignUid As Guid
    End Class
End Namespace
