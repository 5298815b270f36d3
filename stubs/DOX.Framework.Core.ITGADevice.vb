' Stand-in for the host platform's DOX.Framework.Core.ITGADevice: a device of the technical
' building equipment as the element index (PIDX) stores it.
Namespace DOX.Framework.Core

    Partial Public Interface ITGADevice
        Property TypeUID As Guid
        Property UID As Guid
        Property Name As String
        Property HID As HID
        Property Hersteller As String
    End Interface

End Namespace
