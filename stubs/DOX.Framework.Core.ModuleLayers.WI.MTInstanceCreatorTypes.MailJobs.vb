' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.WI.MTInstanceCreatorTypes (how a
' maintenance instance was created). The real codes are not known here: the single-instance types are
' numbered 1 (single) and 2 (single, manual).
Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class MTInstanceCreatorTypes
        Public Const [Single] As Integer = 1
        Public Const SingleManual As Integer = 2

        ''' <summary>The single-instance creator types as an SQL IN list.</summary>
        Public Shared Function SingleIn() As String
            Return [Single] & "," & SingleManual
        End Function
    End Class

End Namespace
