' Stand-in for the host platform's TORTERIO.BLL.Attributes: markers on event-parameter properties
' (which property holds the property id, object id or RKV id) and the display texts of a Boolean.
Namespace TORTERIO.BLL.Attributes

    <AttributeUsage(AttributeTargets.Property)> Public Class LiegIdAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)> Public Class ObjektIdAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)> Public Class RKVIdAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)> Public Class BoolTextAttribute
        Inherits Attribute
        Public ReadOnly Property TrueText As String
        Public ReadOnly Property FalseText As String
        Public Sub New(trueText As String, falseText As String)
            Me.TrueText = trueText
            Me.FalseText = falseText
        End Sub
    End Class

End Namespace
