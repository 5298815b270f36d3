' Stand-in for the element key of the host platform's document/infrastructure framework
' (DOX.Framework.Core.HID): a hierarchical ID whose parts are joined by "-", e.g.
' IGP-001111-PRIVAT-00001 (part 0 is the root; the intend of an element is the index of its last part).
Namespace DOX.Framework.Core

    Partial Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = If(value, "")
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value
        End Function

        ''' <summary>The last part (the element's own number).</summary>
        Public ReadOnly Property Part As String
            Get
                Return m_Value.Split("-"c).Last()
            End Get
        End Property

        ''' <summary>Part index (0 = root) of hid, "" when it has fewer parts.</summary>
        Public Shared Function GetHIDPart(hid As String, index As Integer) As String
            Dim parts As String() = If(hid, "").Split("-"c)
            Return If(index >= 0 AndAlso index < parts.Length, parts(index), "")
        End Function

        ''' <summary>The index of the last part of hid.</summary>
        Public Shared Function GetIntend(hid As String) As Integer
            Return If(hid, "").Split("-"c).Length - 1
        End Function

        Public Shared Widening Operator CType(value As HID) As String
            Return If(value Is Nothing, Nothing, value.m_Value)
        End Operator
    End Class

End Namespace
