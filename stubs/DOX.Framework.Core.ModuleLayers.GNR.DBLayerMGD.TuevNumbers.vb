' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.GNR.DBLayerMGD (the inspection
' number pools): SelectFreeReservedTuevNumbers asks the data source for each pool's full name and
' its count of reserved numbers not yet used (FULL_NAME, FreeNumbers).
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.GNR

    Partial Public Class DBLayerMGD

        Public Shared Function SelectFreeReservedTuevNumbers(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT p.FULL_NAME, COUNT(n.ID) AS FreeNumbers FROM T_MGD_TUEVNUMBERPOOL p " &
                               "LEFT JOIN T_MGD_TUEVNUMBER n ON n.POOL_ID = p.ID AND n.RESERVED = 1 AND n.USED = 0 GROUP BY p.FULL_NAME")
        End Function
    End Class

End Namespace
