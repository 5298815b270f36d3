' Stand-in for the host platform's TORTERIO.BLL.FMEnergieExterne: energy-accounting units (EBB) of
' external entry are rows of EM_EXT_EBB (EBB_ID, YEAR, CLOSED) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMEnergieExterne

        ''' <summary>The EBBs of the year whose entry is not closed (CLOSED empty, 0 or false).</summary>
        Public Shared Function SelectOpenEBBs(ds As TORTERIODataSource, year As Integer) As DataTable
            Return ds.RunQuery("SELECT EBB_ID, YEAR, CLOSED FROM EM_EXT_EBB WHERE YEAR=@year AND ISNULL(CLOSED, 0)=0", ds.GetNewParameter("@year", year))
        End Function
    End Class

End Namespace
