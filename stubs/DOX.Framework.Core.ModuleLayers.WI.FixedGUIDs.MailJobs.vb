' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.WI.FixedGUIDs (fixed ids of
' maintenance definitions). The real values are not known here: each is the name-based GUID (MD5) of
' its own name, so it stays the same on every run.
Imports System.Security.Cryptography
Imports System.Text

Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class FixedGUIDs
        Public Shared ReadOnly IGP_Internes_Geraet_Pruefung_ASGUID As Guid = NameGuid("IGP_Internes_Geraet_Pruefung_ASGUID")

        Private Shared Function NameGuid(name As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(name)))
            End Using
        End Function
    End Class

End Namespace
