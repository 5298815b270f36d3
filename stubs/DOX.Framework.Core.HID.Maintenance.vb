' Stand-in for the host platform's DOX.Framework.Core.HID: the parent HID and the conversion from a
' string, done for real (parts separated by "-").
Namespace DOX.Framework.Core

    Partial Public Class HID

        ''' <summary>The HID without its last part (Nothing for a root HID).</summary>
        Public ReadOnly Property Parent As HID
            Get
                Dim pos As Integer = m_Value.LastIndexOf("-"c)
                Return If(pos < 0, Nothing, New HID(m_Value.Substring(0, pos)))
            End Get
        End Property

        Public Shared Widening Operator CType(value As String) As HID
            Return New HID(value)
        End Operator
    End Class

End Namespace
