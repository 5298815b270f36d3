' Stand-in for the host platform's DOX.Framework.Core.HID: GetHIDParent, the HID without its last
' level (as HID.Parent).
Namespace DOX.Framework.Core

    Partial Public Class HID

        Public Shared Function GetHIDParent(hid As HID) As HID
            Return hid.Parent
        End Function
    End Class

End Namespace
