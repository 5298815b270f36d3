' Stand-in for the maintenance-instance members of the host platform's maintenance module
' (DOX.Framework.Core.ModuleLayers.WI.DBLayerWI): instances are rows of TORTERIO_DOX.MT_INSLIST
' (INS_ID, INS_HID, ASSIGN_UID, INS_STATE, INS_DATEMT, ...) read from the data source handed in;
' aborting one is a parameterised UPDATE through it.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    ''' <summary>States of a maintenance instance (INS_STATE).</summary>
    Public Enum MTStates
        User = 10
        OpenForClosing = 20
        windowOpenForClosing = 21
        Aborted = 90
    End Enum

    Partial Public Class DBLayerWI

        ''' <summary>The instances of element hid in the given state (of maintenance type mtUid unless Guid.Empty).</summary>
        Public Shared Function SelectMaintainInstances(ds As TORTERIODataSource, hid As String, mtUid As Guid, state As MTStates, withClosed As Boolean, withOpen As Boolean, withTemplates As Boolean) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.MT_INSLIST WHERE INS_HID=@hid AND (@mtuid IS NULL OR ASSIGN_UID=@mtuid) AND INS_STATE=@state",
                               ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@mtuid", If(mtUid = Guid.Empty, Nothing, CObj(mtUid))), ds.GetNewParameter("@state", CInt(state)))
        End Function

        ''' <summary>Sets instance insId to the aborted state.</summary>
        Public Shared Sub AbortMaintainInstance(ds As TORTERIODataSource, insId As Integer)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE=@state WHERE INS_ID=@id",
                                ds.GetNewParameter("@state", CInt(MTStates.Aborted)), ds.GetNewParameter("@id", insId))
        End Sub
    End Class

End Namespace
