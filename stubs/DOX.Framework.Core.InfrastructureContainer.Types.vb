' Stand-in for the host platform's DOX.Framework.Core.InfrastructureContainer (the framework's loaded
' types, handed to type and element calls); the stand-ins need nothing from it.
Namespace DOX.Framework.Core

    ''' <summary>Holds the framework's loaded types; the stand-in needs none.</summary>
    Partial Public Class InfrastructureContainer
        Public Sub New()
        End Sub
    End Class

End Namespace
