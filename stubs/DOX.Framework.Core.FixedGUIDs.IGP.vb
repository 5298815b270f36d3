' Stand-in for the host platform's DOX.Framework.Core.FixedGUIDs: the fixed ids of the appliance
' inspection (IGP) maintenance definitions. The values are this stand-in's own; data files use them.
Namespace DOX.Framework.Core

    Partial Public Class FixedGUIDs
        Public Shared ReadOnly IGP_Internes_Geraet_Pruefung_DEFUID As New Guid("1a6e0000-0000-4000-8000-000000000001")
        Public Shared ReadOnly IGP_Hausgeraet_Pruefung_1Jaehrig_DEFUID As New Guid("1a6e0000-0000-4000-8000-000000000011")
        Public Shared ReadOnly IGP_Hausgeraet_Pruefung_3Jaehrig_DEFUID As New Guid("1a6e0000-0000-4000-8000-000000000013")
        Public Shared ReadOnly IGP_Hausgeraet_Pruefung_5Jaehrig_DEFUID As New Guid("1a6e0000-0000-4000-8000-000000000015")
    End Class

End Namespace
