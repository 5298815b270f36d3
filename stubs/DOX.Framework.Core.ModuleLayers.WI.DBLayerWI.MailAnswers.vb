' Stand-in for the host platform's maintenance layer DOX.Framework.Core.ModuleLayers.WI.DBLayerWI:
' closing a maintenance instance (a row of TORTERIO_DOX.MT_INSLIST) runs the platform's close
' procedure with the caller's arguments, as a parameterised call through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class DBLayerWI

        ''' <summary>Closes instance insId as of doneDate (now when Nothing), with the next due date
        ''' nextDate (none when Nothing), for user userId; flag1 and flag2 are passed on as given.</summary>
        Public Shared Sub CloseMaintainInstance(ds As TORTERIODataSource, insId As Integer, flag1 As Boolean, flag2 As Boolean,
                                                doneDate As Date?, nextDate As Date?, userId As Integer)
            ds.ExcecuteProcedure("TORTERIO_DOX.MT_CloseInstance",
                                 ds.GetNewParameter("@INS_ID", insId), ds.GetNewParameter("@Flag1", flag1), ds.GetNewParameter("@Flag2", flag2),
                                 ds.GetNewParameter("@DateDone", If(doneDate, DateTime.Now)),
                                 ds.GetNewParameter("@NextDate", If(nextDate.HasValue, CObj(nextDate.Value), DBNull.Value)),
                                 ds.GetNewParameter("@UserId", userId))
        End Sub
    End Class

End Namespace
