' Stand-in for more fixed ids of the host platform's DOX.Framework.Core.FixedGUIDs (see
' FixedGUIDs.IGP.vb): the assignment of the internal device inspection. The real value is not known
' here; a fixed made-up GUID stands for it.
Namespace DOX.Framework.Core

    Partial Public Class FixedGUIDs
        Public Shared ReadOnly IGP_Internes_Geraet_Pruefung_ASGUID As New Guid("1a6e0000-0000-4000-8000-0000000000a1")
    End Class

End Namespace
