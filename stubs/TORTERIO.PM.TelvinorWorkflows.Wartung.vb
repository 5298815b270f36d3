' Stand-in for the maintenance workflow class of the host's workflow assembly
' (TORTERIO.PM.TelvinorWorkflows.Wartung); activities use it only to name their logger.
Namespace TORTERIO.PM.TelvinorWorkflows
    Partial Public Class Wartung
    End Class
End Namespace
