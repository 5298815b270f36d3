' Stand-in for the host platform's DOX.Framework.Core.ModuleLayers.WI.DBLayerWI (maintenance
' instances). Instances are read from the view MT_INSLIST (INS_ID,
' INS_STATE, INS_DATEMT, INS_DATEREMIND as X14 dates, DEF_UID, PIDX_HID, ASSIGN_UID, NAME, ...) and
' written to OT_MT_INSTANCES, as parameterised SQL through the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class DBLayerWI

        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(DBLayerWI))

        Private Shared Function InstanceList(ds As TORTERIODataSource, where As String, ParamArray params As Common.DbParameter()) As DataTable
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.MT_INSLIST" & where, params)
        End Function

        ''' <summary>The instance row (view MT_INSLIST), or Nothing.</summary>
        Public Shared Function SelectMaintainInstance(ds As TORTERIODataSource, id As Integer) As DataRow
            Return MaintenanceRows.RowWhere(InstanceList(ds, " WHERE INS_ID=@id", ds.GetNewParameter("@id", id)), "INS_ID", id)
        End Function

        ''' <summary>Instances still open whose due date (or, with useDateRemind, reminder date) has
        ''' passed.</summary>
        Public Shared Function SelectIncompleteMaintains(ds As TORTERIODataSource, useDateRemind As Boolean) As DataTable
            Dim dateColumn As String = If(useDateRemind, "INS_DATEREMIND", "INS_DATEMT")
            Dim t As DataTable = InstanceList(ds, " WHERE INS_STATE<@closed AND " & dateColumn & "<@today",
                                              ds.GetNewParameter("@closed", CInt(MTStates.Closed)), ds.GetNewParameter("@today", Date.Today.ToString("yyyyMMddHHmmss")))
            Dim result As DataTable = t.Clone()
            If Not t.Columns.Contains("INS_STATE") OrElse Not t.Columns.Contains(dateColumn) Then Return result
            For Each r As DataRow In t.Rows
                If Val(r("INS_STATE").ToString()) < MTStates.Closed AndAlso r(dateColumn).ToString() <> "" AndAlso String.CompareOrdinal(r(dateColumn).ToString(), Date.Today.ToString("yyyyMMddHHmmss")) < 0 Then result.ImportRow(r)
            Next
            Return result
        End Function

        ''' <summary>Closes the instance (as incomplete when incomplete is set) on processedDate (now
        ''' when not given); with createNext a follow-up instance due on nextDate is inserted. Returns
        ''' the follow-up's id (one above the highest INS_ID), or the closed id.</summary>
        Public Shared Function CloseMaintainInstance(ds As TORTERIODataSource, id As Integer, createNext As Boolean, secondFlag As Boolean,
                                                     processedDate As DateTime?, nextDate As DateTime?, userId As Integer, Optional incomplete As Boolean = False) As Integer
            Log.InfoFormat("CloseMaintainInstance {0}: createNext={1}, flag={2}, processed={3}, next={4}, user={5}, incomplete={6}",
                           id, createNext, secondFlag, processedDate, nextDate, userId, incomplete)
            Dim state As MTStates = If(incomplete, MTStates.Incomplete, MTStates.Closed)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_MT_INSTANCES SET STATE=@state, DateProcessed=@processed, CHUID=@chuid, CHDATE=@chdate WHERE ID=@id",
                                ds.GetNewParameter("@state", CInt(state)), ds.GetNewParameter("@processed", If(processedDate, DateTime.Now)),
                                ds.GetNewParameter("@chuid", userId), ds.GetNewParameter("@chdate", DateTime.Now), ds.GetNewParameter("@id", id))
            If Not createNext Then Return id
            Dim old As DataRow = SelectMaintainInstance(ds, id)
            Dim newId As Integer = InstanceList(ds, "").Rows.Cast(Of DataRow)().Select(Function(r) CInt(Val(r("INS_ID").ToString()))).DefaultIfEmpty(id).Max() + 1
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.OT_MT_INSTANCES (ID, ASSIGN_UID, PIDX_HID, DateStart, DateMaintenance, STATE, CRUID, CRDATE) VALUES (@id, @assign, @hid, @start, @datemt, @state, @cruid, @crdate)",
                                ds.GetNewParameter("@id", newId), ds.GetNewParameter("@assign", If(old Is Nothing, CObj(DBNull.Value), old("ASSIGN_UID"))),
                                ds.GetNewParameter("@hid", If(old Is Nothing, CObj(DBNull.Value), old("PIDX_HID"))), ds.GetNewParameter("@start", If(processedDate, DateTime.Now)),
                                ds.GetNewParameter("@datemt", MaintenanceRows.DbValue(nextDate)), ds.GetNewParameter("@state", CInt(MTStates.Open)),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", DateTime.Now))
            Return newId
        End Function

        Public Shared Sub UpdateMaintainInstanceComment(ds As TORTERIODataSource, id As Integer, comment As String)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_MT_INSTANCES SET COMMENT=@comment WHERE ID=@id",
                                ds.GetNewParameter("@comment", MaintenanceRows.DbValue(comment)), ds.GetNewParameter("@id", id))
        End Sub

        ''' <summary>Opens a new instance of the assignment for the element; returns its id.</summary>
        Public Shared Function InsertMaintainInstance(ds As TORTERIODataSource, assignUid As Guid, hid As String, dateStart As DateTime, dateMaintenance As DateTime,
                                                      dateRemind As DateTime, remindPnr As String, remindMail As String, comment As String, state As Integer,
                                                      creatorType As String, creatorId As String, userId As Integer) As Integer
            Dim newId As Integer = InstanceList(ds, "").Rows.Cast(Of DataRow)().Select(Function(r) CInt(Val(r("INS_ID").ToString()))).DefaultIfEmpty(0).Max() + 1
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.OT_MT_INSTANCES (ID, ASSIGN_UID, PIDX_HID, DateStart, DateMaintenance, DateRemind, RemindPNR, RemindMail, COMMENT, STATE, CREATOR_TYPE, CREATOR_ID, CRUID, CRDATE) " &
                                "VALUES (@id, @assign, @hid, @start, @datemt, @remind, @remindpnr, @remindmail, @comment, @state, @creatortype, @creatorid, @cruid, @crdate)",
                                ds.GetNewParameter("@id", newId), ds.GetNewParameter("@assign", assignUid), ds.GetNewParameter("@hid", hid),
                                ds.GetNewParameter("@start", dateStart), ds.GetNewParameter("@datemt", dateMaintenance), ds.GetNewParameter("@remind", dateRemind),
                                ds.GetNewParameter("@remindpnr", MaintenanceRows.DbValue(remindPnr)), ds.GetNewParameter("@remindmail", MaintenanceRows.DbValue(remindMail)),
                                ds.GetNewParameter("@comment", MaintenanceRows.DbValue(comment)), ds.GetNewParameter("@state", state), ds.GetNewParameter("@creatortype", creatorType),
                                ds.GetNewParameter("@creatorid", creatorId), ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", DateTime.Now))
            Return newId
        End Function

        ''' <summary>An extended assignment value (e.g. "Firma") of the assignment for the element,
        ''' from OT_MT_ASSIGN_EXT (ASSIGN_UID, HID, KEY, VALUE); Nothing when not set.</summary>
        Public Shared Function SelectErweiterteZuweisung(ds As TORTERIODataSource, assignUid As Guid, hid As String, key As String) As Object
            Dim r As DataRow = MaintenanceRows.RowWhere(ds.RunQuery("SELECT ASSIGN_UID, HID, [KEY], VALUE FROM TORTERIO_DOX.OT_MT_ASSIGN_EXT WHERE ASSIGN_UID=@assign AND HID=@hid AND [KEY]=@key",
                                                    ds.GetNewParameter("@assign", assignUid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@key", key)),
                                        "ASSIGN_UID", assignUid, "HID", hid, "KEY", key)
            Return If(r Is Nothing, Nothing, r("VALUE"))
        End Function
    End Class

End Namespace
