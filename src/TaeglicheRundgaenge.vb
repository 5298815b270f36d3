' Nightly reconciliation of orders in area 3 against their linked maintenance instances, done in
' three passes over the FM data source. First, orders whose instance is due by today have that
' instance closed and advanced, and orders still open are marked incomplete. Next, each open
' top-level order dated before today takes a status derived from the minimum and maximum status of
' its linked sub-orders. Last, unfinished sub-orders with interval type 2 are moved under the
' top-level order for their target day and renumbered. Any exception stops the remaining passes
' and is reported as an error event.
Imports TORTERIO.XMLStructure.Interfaces
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.Activities
Imports System.Workflow.Activities.Rules
Imports System.ComponentModel.Design
Imports System.Data.Common
Imports TORTERIO.XMLStructure
Imports TORTERIO.Common
Imports TORTERIO.Common.DataSource

Imports TORTERIO.Common.DataSource.SQLDataSource
Imports TORTERIO.BLL
Imports DOX.Framework.Core.ModuleLayers.WI

<Serializable()> _
Public Class TaeglicheRundgaenge
    Inherits Activity

    ''' <summary>
    ''' Order status numbers used by the passes below; the min/max rule in the second pass depends
    ''' on their numeric order.
    ''' </summary>
    Const ATV_State_Open As Integer = 10
    Const ATV_State_Closed As Integer = 60
    Const ATV_State_Incomplete As Integer = 200
    Const ATV_State_PartialIncomplete As Integer = 210

    Const ATV_BerId As Integer = 3 'Wartung
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Wartung))
        If configService IsNot Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim wfactivity As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            Try

                ' Selects orders in area 3 that start today or earlier and are linked through
                ' their MTID entry to an instance in state 10. Each row carries the next
                ' maintenance date computed from the instance's last maintenance date and its
                ' definition's interval.
                Dim query As String = "select ins.State as ins_state, a.StatusNum as atv_state,def.INTERVALL,def.INTERVALL_TYPE_ID,  a.id ,a.Auftragsnummer,a.Beginndatum,ins.id as ins_id," & vbCrLf
                query &= "dbo.FromX14Date(TORTERIO_DOX.CalculateNextDate(ins.DateMaintenance,def.INTERVALL,def.INTERVALL_TYPE_ID,0)) As DateNext" & vbCrLf
                query &= "from ATV_Auftrag a " & vbCrLf
                query &= "inner join ATV_Auftrag_Zuw zuw on a.id=zuw.AuftragID and zuw.[key]='MTID'" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_INSTANCES ins on zuw.[VALUE] = convert(nvarchar(20),ins.id)" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_ASSIGN as asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID" & vbCrLf
                query &= "where a.Bereich = " & ATV_BerId.ToString & " and ins.State = 10 and convert(nvarchar(20),a.Beginndatum,102) <= convert(nvarchar(20),GETDATE(),102)" & vbCrLf

                Dim dt As DataTable = ds.RunQuery(query)
                Dim dict As New Dictionary(Of Integer, DataRow)

                Dim alleids As String = ""
                Dim aktdate As Date = Date.Now
                Dim aktdatestr As String = aktdate.ToString("yyyyMMdd")

                For Each r As DataRow In dt.Rows
                    ' An order can appear in several rows, and only its first row goes into the
                    ' lookup. Its id is still appended once per row, which only repeats values in
                    ' the IN list.
                    Dim key As Integer = r("id")
                    alleids &= key.ToString & ","
                    If Not dict.ContainsKey(key) Then
                        dict.Add(key, r)
                    End If
                Next

                alleids = alleids.TrimEnd(",")
                ' With no matching rows the order fetch is skipped entirely, so an empty IN list
                ' never reaches the query.
                Dim auftdt As DataTable = If(alleids = String.Empty, Nothing, FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, ATV_BerId, True, "auftrag.id in (" & alleids & ")", False, -1, False, False, 0))

                If auftdt IsNot Nothing AndAlso auftdt.Rows.Count > 0 Then
                    For Each auftr As DataRow In auftdt.Rows
                        ' The fetch is restricted to ids from the first query, so every returned
                        ' order has an entry in the lookup.
                        Dim r As DataRow = dict(CType(auftr("ID"), Integer))
                        Dim nextdate As Date = r("DateNext")

                        ' Both sides are fixed-width yyyyMMdd strings, so comparing them as text
                        ' gives the same order as comparing the dates.
                        If nextdate.ToString("yyyyMMdd") <= aktdatestr Then
                            'wurde schon in dox abgeschlossen
                            Dim newState As Boolean = False
                            ' An open order is saved as incomplete (status 200), and both that
                            ' case and an already incomplete order pass True to the close call.
                            ' Every other status passes False on the first close.
                            Select Case auftr("StatusNum")
                                Case ATV_State_Open
                                    'wenns noch offen ist auf "unvollständig" setzen
                                    auftr("StatusNum") = ATV_State_Incomplete
                                    FMAuftragsverwaltung.SaveAuftrag(ds, auftr)
                                    newState = True
                                Case ATV_State_Incomplete
                                    newState = True
                            End Select

                            Dim enddat = CType(auftr("Beginndatum"), Date?)
                            Dim ins_id = CType(r("ins_id"), Integer)
                            ' Each round closes the current instance and continues with the id the
                            ' close returns. The next date is recomputed from that instance's
                            ' INS_DATEMT and the definition's interval. The loop stops once the
                            ' next date is today or later, so an instance overdue by several
                            ' intervals is closed once per missed interval. Rounds after the first
                            ' always pass True.
                            Do
                                ins_id = DBLayerWI.CloseMaintainInstance(ds, ins_id, True, True, enddat, Nothing, auftr("CHUID"), newState)

                                Dim ins_row = DBLayerWI.SelectMaintainInstance(ds, ins_id)
                                Dim nd = DBLayerWI.CalculateNextDate(ds, CType(r("INTERVALL"), Single), CType(r("INTERVALL_TYPE_ID"), MTIntervalTypes), FMCommon.FromX14Date(ins_row("INS_DATEMT")), "", "")
                                nextdate = nd.Value
                                newState = True
                                'wiederholen bis leeren auftrag generiert wird
                            Loop While nextdate.ToString("yyyyMMdd") < aktdatestr

                        End If
                    Next
                End If

                'Jetzt Nachtragen
                auftdt = FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, ATV_BerId, False, "auftrag.parentid is null and auftrag.StatusNum=" & ATV_State_Open.ToString, False, -1, False, False, 0)
                ' Collects the status of each sub-order of one parent that is linked to a
                ' maintenance instance. A sub-order counts if it is closed, if its interval type
                ' is not 2, or if @IsFriday is non-zero. The @closedstate parameter added below is
                ' not used in this text.
                query = "select sub.StatusNum,sub.id from ATV_Auftrag  a" & vbCrLf
                query &= "inner join ATV_Auftrag sub on a.id=sub.ParentID" & vbCrLf
                query &= "inner join ATV_Auftrag_zuw zuw on sub.ID=zuw.AuftragID and zuw.[key]='MTID'" & vbCrLf
                query &= "inner join ATV_Status stat on sub.StatusNum=stat.StatusNum" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_INSTANCES ins on convert(nvarchar(20),ins.id)=zuw.[value]" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
                query &= "inner join torterio_dox.OT_MT_DEFINITIONS def on asg.DEF_UID = def.DEF_UID" & vbCrLf
                query &= "where a.id=@atvid and ((def.INTERVALL_TYPE_ID <> 2 or @IsFriday <> 0) or stat.ClosedState <> 0) " & vbCrLf
                aktdate = Date.Now
                ' @IsFriday is set to 1 only when the run happens on a Saturday, so
                ' interval-type-2 sub-orders that are still open are counted on that day only.
                Dim nIsFriday As Integer = If(aktdate.DayOfWeek = DayOfWeek.Saturday, 1, 0)
                For Each auftr As DataRow In auftdt.Rows
                    aktdate = auftr("Beginndatum")
                    ' Only parents that begin before today are reassessed. A parent starting today
                    ' is left open even if it has qualifying sub-orders.
                    If aktdate.ToString("yyyyMMdd") < aktdatestr Then
                        Dim subdt As DataTable = ds.RunQuery(query, ds.GetNewParameter("@atvid", auftr("ID")), ds.GetNewParameter("@closedstate", ATV_State_Closed), ds.GetNewParameter("@IsFriday", nIsFriday))
                        If subdt IsNot Nothing AndAlso subdt.Rows.Count > 0 Then
                            ' The min/max pair stands in for the whole set of statuses. For
                            ' example, {60,60} gives 60, {10,200} gives max 200 and min 10, so
                            ' 200, and {10,60} fails both tests and gives 210.
                            Dim min As Integer = Integer.MaxValue
                            Dim max As Integer = 0
                            For Each r As DataRow In subdt.Rows
                                Dim stat = r("StatusNum")
                                log.Info("Taegliche Rundgaenge SubId:" & r("ID").ToString & ", StatusNum:  " & stat.ToString)
                                If min > stat Then
                                    min = stat
                                End If

                                If max < stat Then
                                    max = stat
                                End If
                            Next
                            log.Info("Taegliche Rundgaenge MaxStat:" & max.ToString & ", MinStat:  " & min.ToString)
                            Dim row = subdt.Rows(0)
                            'allles erledigt - > erledigt
                            Dim nNewStat As Integer = ATV_State_PartialIncomplete
                            ' Any sub-order status above 200 makes the maximum miss both branches,
                            ' so the parent falls back to 210.
                            If max = ATV_State_Closed AndAlso min = ATV_State_Closed Then 'Erledigt
                                nNewStat = ATV_State_Closed
                            ElseIf max = ATV_State_Incomplete OrElse max = ATV_State_Open Then
                                'eins ist offen oder in Arbeit, 
                                'jetzt schauen obs nur kein und erlediglt gibt
                                If min = ATV_State_Incomplete OrElse min = ATV_State_Open Then
                                    'unvollständig wenn alle min bei den betreffden sind
                                    nNewStat = ATV_State_Incomplete
                                End If
                            End If

                            'status setzen
                            auftr("StatusNum") = nNewStat
                            ' The parent is saved only when at least one sub-order qualified; a
                            ' parent without sub-orders keeps its status.
                            FMAuftragsverwaltung.SaveAuftrag(ds, auftr)
                        End If
                    End If
                Next
                'Auf neue NAchtragen
                'Falls die buchung nicht rechtzeitig erfolgte
                'parentauftraege suchen wo in den wochen auchen auftraege liegen
                query = "DECLARE @now date = GETDATE()" & vbCrLf
                query &= "SET DATEFIRST 7;" & vbCrLf
                query &= "select a.ID as NewParentId,a.Auftragsnummer,sub.ID,sub.newDate from" & vbCrLf
                query &= "(" & vbCrLf
                query &= "	select " & vbCrLf
                query &= "" & vbCrLf
                query &= "	-- Wenn beginndatum vor dieser Woche dann auf den Freitag diese woche schieben" & vbCrLf
                query &= " --Wenn diese Woche dann auf diesen Tag schieben" & vbCrLf
                query &= "	case when sub.Beginndatum < DATEADD(DAY,-(DATEPART(weekday,@now) - 2),@now)" & vbCrLf
                query &= "		Then" & vbCrLf
                query &= "			DATEADD(DAY,6 - DATEPART(weekday,sub.Beginndatum),sub.Beginndatum)" & vbCrLf
                query &= "		Else" & vbCrLf
                query &= "			@now" & vbCrLf
                query &= "	End As newDate" & vbCrLf
                query &= "	,sub.*" & vbCrLf
                query &= "" & vbCrLf
                query &= "	from  ATV_Auftrag sub " & vbCrLf
                query &= "	inner join ATV_Auftrag_zuw zuw On Sub.ID=zuw.AuftragID And zuw.[key]='MTID'" & vbCrLf
                query &= "	inner join ATV_Status stat on sub.StatusNum=stat.StatusNum" & vbCrLf
                query &= "	inner join torterio_dox.OT_MT_INSTANCES ins On convert(nvarchar(20),ins.id)=zuw.[value]" & vbCrLf
                query &= "	inner join torterio_dox.OT_MT_ASSIGN asg on ins.ASSIGN_UID = asg.ASSIGN_UID" & vbCrLf
                query &= "	inner join torterio_dox.OT_MT_DEFINITIONS def On asg.DEF_UID = def.DEF_UID" & vbCrLf
                query &= "" & vbCrLf
                query &= "	where Sub.Bereich=" & ATV_BerId.ToString & " And (def.INTERVALL_TYPE_ID = 2 And stat.ClosedState =0) " & vbCrLf
                query &= "	-- alle die in dieser Woche sind oder älter" & vbCrLf
                query &= " And Sub.Beginndatum < DateAdd(Day, 7 - DatePart(Weekday,@now),@now) --sonntag testen" & vbCrLf
                query &= ") as sub" & vbCrLf
                ' The new parent must begin on newDate (style 102 compares only the day), be
                ' top-level in area 3, have the same Auftraggeber, and have a Standort equal to
                ' the first six characters of the sub-order's. Rows already under that parent are
                ' excluded.
                query &= "inner join ATV_Auftrag a On convert(nvarchar(20),Sub.newDate,102) =  convert(nvarchar(20),a.Beginndatum,102) " & vbCrLf
                query &= "		and left(sub.Standort,6)=a.Standort and sub.Auftraggeber = a.Auftraggeber and a.ParentID is null and a.Bereich=" & ATV_BerId.ToString & vbCrLf
                query &= "where sub.ParentID <> a.ID" & vbCrLf
                query &= "order by sub.Beginndatum desc" & vbCrLf

                Dim newdt As DataTable = ds.RunQuery(query)
                log.Info("Taeglich Rundgange Woechentlich schieben" & vbCrLf & query)
                log.Info("RowCount: " & newdt.Rows.Count)
                For Each subrr As DataRow In newdt.Rows
                    ' The highest existing child number is taken in string order, with an empty
                    ' string when there are none. The count taken next supplies the fallback
                    ' suffix.
                    Dim aufnr As String = CType(ds.GetValue("select isnull(max(auftragsnummer),'') from atv_auftrag where parentid=@parentid", ds.GetNewParameter("@parentid", subrr("NewParentId"))), String)
                    Dim cu_child_cnt As Integer = CType(ds.GetValue("select isnull(count(*),0) from atv_auftrag where parentid=@parentid", ds.GetNewParameter("@parentid", subrr("NewParentId"))), Integer)
                    Dim old_aufnr As String = subrr("Auftragsnummer").ToString
                    Dim new_aufnr As String = ""
                    ' A fresh suffix of count+1 is used when the parent has no children, when the
                    ' old number does not start with that highest number, or when the highest
                    ' number starts with a dot. For example, with no children an old number N
                    ' becomes N.1.
                    If aufnr = String.Empty OrElse Not old_aufnr Like aufnr & "*" OrElse aufnr.IndexOf(".") = 0 Then
                        new_aufnr = old_aufnr & "." & (cu_child_cnt + 1).ToString
                    Else
                        Dim nrPart As String
                        Dim newNr As Integer
                        ' Removing the old number plus a dot should leave a plain integer, which
                        ' is incremented. If it does not parse, the count+1 suffix is used
                        ' instead.
                        nrPart = aufnr.Replace(old_aufnr & ".", "")
                        If Integer.TryParse(nrPart, newNr) Then
                            new_aufnr = old_aufnr & "." & (newNr + 1)
                        Else
                            new_aufnr = old_aufnr & "." & (cu_child_cnt + 1).ToString
                        End If
                    End If

                    Dim plist As New List(Of DbParameter)
                    plist.Add(ds.GetNewParameter("@newaufnr", new_aufnr))
                    plist.Add(ds.GetNewParameter("@newparentid", subrr("NewParentId")))
                    plist.Add(ds.GetNewParameter("@atvid", subrr("ID")))
                    ' The number and the parent change in one statement, so a moved sub-order
                    ' never shows its new parent with its old number.
                    ds.ExcecuteNonQuery("update atv_auftrag set Auftragsnummer=@newaufnr, parentid=@newparentid where id=@atvid", plist.ToArray)
                    log.Info("Wo Updated. NewAtvNum: " & new_aufnr & ", NewParentId: " & subrr("NewParentId").ToString & ", ID: " & subrr("ID").ToString)

                Next


            Catch ex As Exception
                ' Errors are reported only when the workflow activity could be resolved; otherwise
                ' they are swallowed, and the activity still ends Closed.
                If wfactivity IsNot Nothing Then
                    PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, ex, wfactivity.EventSenderId, wfactivity.Bereich, wfactivity.SubBereich)
                End If
            End Try
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
