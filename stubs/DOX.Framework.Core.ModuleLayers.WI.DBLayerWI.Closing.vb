' Stand-in for the instance closing of the host platform's maintenance layer (DOX.Framework.Core.
' ModuleLayers.WI.DBLayerWI): instances are rows of TORTERIO_DOX.MT_INSLIST (INS_ID, ASSIGN_UID, INS_HID,
' INS_DATEMT as X14 date, INS_STATE: 10 open, 30 closed), their definitions reached through TORTERIO_DOX.OT_MT_ASSIGN
' (ASSIGN_UID, DEF_UID) and TORTERIO_DOX.OT_MT_DEFINITIONS (DEF_UID, INTERVALL, INTERVALL_TYPE_ID).
' Closing writes parameterised statements and hands back the follow-up instance: the next one of the
' same assignment in the data, else a new one inserted at the next due date. Next dates are computed.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers.WI

    Public Enum MTIntervalTypes
        Daily = 1
        Weekly = 2
        Monthly = 3
        Yearly = 4
    End Enum

    Partial Public Class DBLayerWI

        Private Const ClosedState As Integer = 30

        ''' <summary>The instance row id, or Nothing.</summary>
        Public Shared Function SelectMaintainInstance(ds As TORTERIODataSource, id As Integer) As DataRow
            Return ds.GetFirstRow("SELECT * FROM TORTERIO_DOX.MT_INSLIST WHERE INS_ID=@ins_id", ds.GetNewParameter("@ins_id", id))
        End Function

        ''' <summary>The date interval units of the given type after fromDate; Nothing for no interval.</summary>
        Public Shared Function CalculateNextDate(ds As TORTERIODataSource, interval As Single, intervalType As MTIntervalTypes, fromDate As Date, s1 As String, s2 As String) As Date?
            If interval <= 0 Then Return Nothing
            Select Case intervalType
                Case MTIntervalTypes.Daily : Return fromDate.AddDays(interval)
                Case MTIntervalTypes.Weekly : Return fromDate.AddDays(7 * interval)
                Case MTIntervalTypes.Monthly : Return fromDate.AddMonths(CInt(interval))
                Case MTIntervalTypes.Yearly : Return fromDate.AddYears(CInt(interval))
            End Select
            Return Nothing
        End Function

        ''' <summary>Closes instance id (done on doneDate, or now; incomplete when asked). With
        ''' createNext, returns the follow-up instance: the next one of the assignment in the data, or
        ''' a new one due on nextDate (or one interval after this one's due date). Else returns 0.</summary>
        Public Shared Function CloseMaintainInstance(ds As TORTERIODataSource, id As Integer, createNext As Boolean, fromDueDate As Boolean, doneDate As Date?, nextDate As Date?, userId As Object, Optional incomplete As Boolean = False) As Integer
            Dim ins As DataRow = SelectMaintainInstance(ds, id)
            If ins Is Nothing Then Throw New ArgumentException("No maintenance instance " & id)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.MT_INSLIST SET INS_STATE=@state, INS_INCOMPLETE=@incomplete, INS_DATEDONE=@done, CHUID=@chuid, CHDAT=@chdat WHERE INS_ID=@id",
                                ds.GetNewParameter("@state", ClosedState), ds.GetNewParameter("@incomplete", incomplete), ds.GetNewParameter("@done", If(doneDate, Date.Now)),
                                ds.GetNewParameter("@chuid", Convert.ToString(userId)), ds.GetNewParameter("@chdat", Date.Now), ds.GetNewParameter("@id", id))
            If Not createNext Then Return 0
            Dim assignUid As String = Convert.ToString(ins("ASSIGN_UID")), due As String = Convert.ToString(ins("INS_DATEMT"))
            Dim follow As DataRow = ds.GetFirstRow("SELECT TOP 1 * FROM TORTERIO_DOX.MT_INSLIST WHERE ASSIGN_UID=@assign_uid AND INS_DATEMT>@due ORDER BY INS_DATEMT",
                                                   ds.GetNewParameter("@assign_uid", assignUid), ds.GetNewParameter("@due", due))
            If follow IsNot Nothing Then Return CInt(follow("INS_ID"))
            If Not nextDate.HasValue Then
                Dim asg As DataRow = ds.GetFirstRow("SELECT ASSIGN_UID, DEF_UID FROM TORTERIO_DOX.OT_MT_ASSIGN WHERE ASSIGN_UID=@assign_uid", ds.GetNewParameter("@assign_uid", assignUid))
                Dim def As DataRow = If(asg Is Nothing, Nothing, ds.GetFirstRow("SELECT DEF_UID, INTERVALL, INTERVALL_TYPE_ID FROM TORTERIO_DOX.OT_MT_DEFINITIONS WHERE DEF_UID=@def_uid", ds.GetNewParameter("@def_uid", asg("DEF_UID"))))
                If def Is Nothing Then Throw New InvalidOperationException("No interval for maintenance instance " & id)
                nextDate = CalculateNextDate(ds, CSng(Val(def("INTERVALL"))), CType(CInt(Val(def("INTERVALL_TYPE_ID"))), MTIntervalTypes), Date.ParseExact(Left(due & "000000", 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture), "", "")
            End If
            Dim newId As Integer = TORTERIO.BLL.FMCommon.GetMaxAutoIDFromTable(ds, "TORTERIO_DOX.MT_INSLIST", "INS_ID") + 1
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.MT_INSLIST (INS_ID, ASSIGN_UID, INS_HID, INS_DATEMT, INS_STATE, CRUID, CRDAT) VALUES (@id, @assign_uid, @ins_hid, @ins_datemt, @state, @cruid, @crdat)",
                                ds.GetNewParameter("@id", newId), ds.GetNewParameter("@assign_uid", assignUid), ds.GetNewParameter("@ins_hid", Convert.ToString(ins("INS_HID"))),
                                ds.GetNewParameter("@ins_datemt", nextDate.Value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)), ds.GetNewParameter("@state", CInt(MTStates.User)),
                                ds.GetNewParameter("@cruid", Convert.ToString(userId)), ds.GetNewParameter("@crdat", Date.Now))
            Return newId
        End Function
    End Class

End Namespace
