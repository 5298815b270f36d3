' Stand-in for the host platform's search-area numbers TORTERIO.PM.Parameters.SuchbereichNumbers.
Namespace TORTERIO.PM.Parameters

    Public Enum SuchbereichNumbers
        Rechtsregister
    End Enum

End Namespace
