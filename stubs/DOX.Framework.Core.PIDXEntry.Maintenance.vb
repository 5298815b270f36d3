' Stand-in for the host platform's DOX.Framework.Core.PIDXEntry (an element of the infrastructure
' index PIDX) and its state enum PIDXEntryState. The element's row comes from table PIDX (UID, HID,
' TYPE_UID, NAME, STATE, ...), see DataElements.
Namespace DOX.Framework.Core

    Partial Public Class PIDXEntry
        Public Property UID As Guid
        Public Property HID As HID
        Public Property TypeId As Guid
        Public Property Name As String
    End Class

    Public Enum PIDXEntryState
        Active = 10
        Deleted = 99
    End Enum

End Namespace
