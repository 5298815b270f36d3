' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.GNR.DBLayerMGD (the inspection
' number pools): SelectFreeReservedTuevNumbers gives each pool's full name and its count of reserved
' numbers not yet used (FULL_NAME, FreeNumbers), read from T_MGD_TUEVNUMBERPOOL and T_MGD_TUEVNUMBER
' (POOL_ID, RESERVED, USED) through the data source, one count per pool.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.GNR

    Partial Public Class DBLayerMGD

        Public Shared Function SelectFreeReservedTuevNumbers(ds As TORTERIODataSource) As DataTable
            Dim result As New DataTable("T_MGD_TUEVNUMBERPOOL")
            result.Columns.Add("FULL_NAME", GetType(String))
            result.Columns.Add("FreeNumbers", GetType(Integer))
            For Each pool As DataRow In ds.RunQuery("SELECT ID, FULL_NAME FROM T_MGD_TUEVNUMBERPOOL").Rows
                result.Rows.Add(pool("FULL_NAME"), CInt(ds.GetValue("SELECT COUNT(*) FROM T_MGD_TUEVNUMBER WHERE POOL_ID = @pool AND RESERVED = 1 AND USED = 0", ds.GetNewParameter("@pool", pool("ID")))))
            Next
            Return result
        End Function
    End Class

End Namespace
