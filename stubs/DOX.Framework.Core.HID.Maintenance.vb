' Stand-in for the host platform's DOX.Framework.Core.HID: a hierarchical element id whose parts are
' separated by "-" ("IGP-123456-PRIVAT"). Parsing is done for real.
Namespace DOX.Framework.Core

    Partial Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = If(value, "")
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value
        End Function

        ''' <summary>The HID without its last part (Nothing for a root HID).</summary>
        Public ReadOnly Property Parent As HID
            Get
                Dim pos As Integer = m_Value.LastIndexOf("-"c)
                Return If(pos < 0, Nothing, New HID(m_Value.Substring(0, pos)))
            End Get
        End Property

        ''' <summary>Part number index (0 = root), or "" when the HID has fewer parts.</summary>
        Public Shared Function GetHIDPart(hid As HID, index As Integer) As String
            Dim parts As String() = If(hid Is Nothing, "", hid.ToString()).Split("-"c)
            Return If(index >= 0 AndAlso index < parts.Length, parts(index), "")
        End Function

        Public Shared Widening Operator CType(value As String) As HID
            Return New HID(value)
        End Operator
    End Class

End Namespace
