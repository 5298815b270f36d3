' Stand-in for members of the host platform's DOX.Framework.Core.ModuleLayers.WI.DBLayerWI
' (maintenance instances) besides those of DBLayerWI.Closing.vb, on the same rows of
' TORTERIO_DOX.MT_INSLIST (INS_ID, INS_STATE, INS_DATEMT and INS_DATEREMIND as X14 dates, ...); extended
' assignment values are rows of TORTERIO_DOX.OT_MT_ASSIGN_EXT (ASSIGN_UID, HID, KEY, VALUE). Reads and
' writes are parameterised statements through the data source handed in.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    Partial Public Class DBLayerWI

        ''' <summary>Instances not closed whose due date (or, with useDateRemind, reminder date) is
        ''' before today.</summary>
        Public Shared Function SelectIncompleteMaintains(ds As TORTERIODataSource, useDateRemind As Boolean) As DataTable
            Dim dateColumn As String = If(useDateRemind, "INS_DATEREMIND", "INS_DATEMT")
            Dim today As String = Date.Today.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            Return ds.RunQuery("SELECT * FROM TORTERIO_DOX.MT_INSLIST WHERE INS_STATE<@closed AND " & dateColumn & "<@today",
                               ds.GetNewParameter("@closed", ClosedState), ds.GetNewParameter("@today", today))
        End Function

        Public Shared Sub UpdateMaintainInstanceComment(ds As TORTERIODataSource, id As Integer, comment As String)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.MT_INSLIST SET COMMENT=@comment WHERE INS_ID=@id",
                                ds.GetNewParameter("@comment", comment), ds.GetNewParameter("@id", id))
        End Sub

        ''' <summary>Opens a new instance of the assignment for the element; returns its id (one above
        ''' the highest INS_ID in MT_INSLIST, instances written before included).</summary>
        Public Shared Function InsertMaintainInstance(ds As TORTERIODataSource, assignUid As Guid, hid As String, dateStart As DateTime, dateMaintenance As DateTime,
                                                      dateRemind As DateTime, remindPnr As String, remindMail As String, comment As String, state As Integer,
                                                      creatorType As String, creatorId As String, userId As Integer) As Integer
            Dim newId As Integer = TORTERIO.BLL.FMCommon.GetMaxAutoIDFromTable(ds, "TORTERIO_DOX.MT_INSLIST", "INS_ID") + 1
            Dim x14 = Function(d As DateTime) d.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.MT_INSLIST (INS_ID, ASSIGN_UID, INS_HID, INS_DATESTART, INS_DATEMT, INS_DATEREMIND, INS_REMINDPNR, INS_REMINDMAIL, COMMENT, INS_STATE, CREATOR_TYPE, CREATOR_ID, CRUID, CRDAT) " &
                                "VALUES (@id, @assign_uid, @ins_hid, @start, @datemt, @remind, @remindpnr, @remindmail, @comment, @state, @creatortype, @creatorid, @cruid, @crdat)",
                                ds.GetNewParameter("@id", newId), ds.GetNewParameter("@assign_uid", assignUid.ToString()), ds.GetNewParameter("@ins_hid", hid),
                                ds.GetNewParameter("@start", x14(dateStart)), ds.GetNewParameter("@datemt", x14(dateMaintenance)), ds.GetNewParameter("@remind", x14(dateRemind)),
                                ds.GetNewParameter("@remindpnr", remindPnr), ds.GetNewParameter("@remindmail", remindMail),
                                ds.GetNewParameter("@comment", comment), ds.GetNewParameter("@state", state), ds.GetNewParameter("@creatortype", creatorType),
                                ds.GetNewParameter("@creatorid", creatorId), ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdat", Date.Now))
            Return newId
        End Function

        ''' <summary>An extended assignment value (e.g. "Firma") of the assignment for the element;
        ''' Nothing when not set.</summary>
        Public Shared Function SelectErweiterteZuweisung(ds As TORTERIODataSource, assignUid As Guid, hid As String, key As String) As Object
            Dim r As DataRow = ds.GetFirstRow("SELECT ASSIGN_UID, HID, [KEY], VALUE FROM TORTERIO_DOX.OT_MT_ASSIGN_EXT WHERE ASSIGN_UID=@assign AND HID=@hid AND [KEY]=@key",
                                              ds.GetNewParameter("@assign", assignUid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@key", key))
            Return If(r Is Nothing, Nothing, r("VALUE"))
        End Function
    End Class

End Namespace
