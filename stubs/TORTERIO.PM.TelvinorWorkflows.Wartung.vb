' Stand-in for the host platform's TORTERIO.PM.TelvinorWorkflows.Wartung (a workflow class of the
' host), used by the activities only as the type their logger is named after.
Namespace TORTERIO.PM.TelvinorWorkflows
    Partial Public Class Wartung
    End Class
End Namespace
