' Stand-in for the host platform's element key DOX.Framework.Core.HID: the hierarchical ID text of an
' element (asset, room, ...).
Namespace DOX.Framework.Core
    <Serializable>
    Partial Public Class HID
        Public ReadOnly Property Value As String

        Public Sub New(value As String)
            Me.Value = If(value, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class
End Namespace
