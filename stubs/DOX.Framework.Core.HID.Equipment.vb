' Stand-in for the host platform's DOX.Framework.Core.HID: the hierarchical ID of an element of the
' element index (PIDX), its levels joined by "-" (e.g. "01-0123456789-D-123456"). Parent and
' GetHIDParent drop the last level.
Namespace DOX.Framework.Core

    Partial Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = If(value, "")
        End Sub

        Public ReadOnly Property Parent As HID
            Get
                Return GetHIDParent(Me)
            End Get
        End Property

        Public Shared Function GetHIDParent(hid As HID) As HID
            Dim s As String = hid.ToString()
            Return New HID(If(s.Contains("-"), s.Substring(0, s.LastIndexOf("-"c)), ""))
        End Function

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

End Namespace
