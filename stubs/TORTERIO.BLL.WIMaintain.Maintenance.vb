' Stand-in for the host platform's TORTERIO.BLL.WIMaintain (maintenance-instance event parameter):
' the fields the maintenance jobs read besides those of WIMaintain.Order.vb.
Namespace TORTERIO.BLL
    Partial Public Class WIMaintain
        Public Property Comment As String
        Public Property DefinitionTypeName As String
        Public Property ElementName As String
        Public Property FullElementName As String
        Public Property AssignUid As Guid
    End Class
End Namespace
