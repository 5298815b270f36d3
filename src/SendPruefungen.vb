Imports TORTERIO.PM.Runtime.ClientInterface
Imports DOX.Framework.Core
Imports log4net
Imports Begehung.Core
Imports System.Collections.Specialized
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core.ModuleLayers.WI
Imports System.Workflow.ComponentModel

''' <summary>
''' Mails each responsible person the private devices with an open inspection due between now
''' and one month ahead. Nothing is marked afterwards, so a device is listed on every run until
''' its date has passed or its instance leaves state 10.
''' </summary>
<Serializable()> _
Public Class SendPruefungen
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Assigned at the start of each Execute call and excluded from serialization, so it is only
    ''' set during a run; the catch block uses it to record any failure.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As ILog
    ''' <summary>
    ''' Taken from the workflow; its "table" entry is overwritten for each recipient, so each
    ''' CreateEmail call receives only that person's rows under that key.
    ''' </summary>
    <NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Workflow parameter object, handed unchanged to every mail created.
    ''' </summary>
    <NonSerialized()> _
    Private m_Param As Object

    ''' <summary>
    ''' Defaults to "10"; the value may hold several responsible types separated by semicolons, and
    ''' Execute looks up responsibles for each of them separately.
    ''' </summary>
    Public Shared ResponsibleTypeProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ResponsibleType", GetType(System.String), GetType(SendPruefungen), New System.Workflow.ComponentModel.PropertyMetadata("10"))

    Public Property ResponsibleType() As System.String
        Get
            Return CType(MyBase.GetValue(ResponsibleTypeProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(ResponsibleTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Does nothing without a configuration service. Otherwise it queries due inspections, collects
    ''' one HTML table per responsible person number, and creates one mail per person inside a
    ''' single transaction. Any exception rolls everything back and is logged, and the activity
    ''' still closes, so the workflow carries on.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configservice As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If Not configservice Is Nothing Then
            ' This one data source serves the query, the responsible lookup, the address lookup
            ' and mail creation, so all of them share the transaction opened below.
            Dim ds As TORTERIODataSource = configservice.GetOrCreateDatasource("FM")

            Log = Log4net.LogManager.GetLogger(GetType(SendAenderungsaufforderung))
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' Without a workflow, m_Param and m_TagData keep whatever they held before this call.
            If Not wf Is Nothing Then
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            'Email Häppchen:
            Dim SMTPServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
            ' These settings are read once and passed unchanged to every mail.
            Dim SMTPPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
            Dim SMTPUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim SMTPPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
            Dim MailFrom As String = WorkflowHelper.GetAppSetting("MailFrom")

            Try
                ' Opened before the query so that whatever CreateEmail writes through ds commits
                ' or rolls back together.
                ds.BeginTransaction()

                ' The nested CASE takes the first nonzero device flag in a fixed order: coffee
                ' machine, kettle, fridge, radio, table lamp, user text. For example, a row with
                ' both elart_radio and elart_tischlampe set is named 'Radio'. With no flag set,
                ' the type part is an empty string.
                Dim sqlquery As String = "SELECT mt.*, " & vbCrLf
                sqlquery &= "case " & vbCrLf
                sqlquery &= " when elart_kaffee <> 0 then 'Kaffeemaschine' " & vbCrLf
                sqlquery &= " else " & vbCrLf
                sqlquery &= " case " & vbCrLf
                sqlquery &= "  when elart_wasserkocher  <> 0 then 'Wasserkocher' " & vbCrLf
                sqlquery &= "  else" & vbCrLf
                sqlquery &= "  case " & vbCrLf
                sqlquery &= "  when elart_kuehlschrank  <> 0 then 'Kühlschrank' " & vbCrLf
                sqlquery &= "  else" & vbCrLf
                sqlquery &= "   case " & vbCrLf
                sqlquery &= "   when elart_radio  <> 0 then 'Radio' " & vbCrLf
                sqlquery &= "   else" & vbCrLf
                sqlquery &= "     case " & vbCrLf
                sqlquery &= "    when elart_tischlampe  <> 0 then 'Tischlampe' " & vbCrLf
                sqlquery &= "    else" & vbCrLf
                sqlquery &= "      case " & vbCrLf
                sqlquery &= "     when elart_benutzer  <> 0 then ELART_BENUTZER_TEXT " & vbCrLf
                sqlquery &= "     else" & vbCrLf
                sqlquery &= "       ''" & vbCrLf
                sqlquery &= "     end  " & vbCrLf
                sqlquery &= "    end  " & vbCrLf
                sqlquery &= "   end   " & vbCrLf
                sqlquery &= "  end  " & vbCrLf
                sqlquery &= " end" & vbCrLf
                ' Built the same way as Name in SendAenderungsaufforderung, here under the
                ' name EL_NAME. Keep both expressions in step.
                sqlquery &= "end + ', ' + pers_name + ',Nummer: ' +  right(el.hid,charindex('-',reverse(el.hid))-1) as EL_NAME" & vbCrLf

                sqlquery &= "from torterio_dox.MT_INSLIST as mt" & vbCrLf

                ' The inner join drops list entries that have no matching element row.
                sqlquery &= "inner join torterio_dox.OT_INTERNE_ELPRUEF as el on mt.PIDX_UID = el.UID" & vbCrLf
                ' Left join, so devices whose owner is not in t_fms_person are still listed.
                ' In SQL Server their null DSTNRK sorts first.
                sqlquery &= "left join t_fms_person as pers on left(el.PERS_PNR,7) = pers.PNR" & vbCrLf

                ' The creator-type list from SingleIn is spliced straight into the SQL text.
                sqlquery &= "WHERE mt.INS_CRTYPE IN (" & MTInstanceCreatorTypes.SingleIn() & ")" & vbCrLf
                ' The window includes now and excludes one month later. Both bounds go through
                ' ToX14DateNulled so they match how INS_DATEMT is compared. Example: run on 31
                ' January, AddMonths(1) gives the last day of February.
                sqlquery &= "AND mt.ASSIGN_UID=@assignid AND mt.INS_STATE=10 AND mt.INS_DATEMT >= '" & TORTERIO.BLL.FMCommon.ToX14DateNulled(Now) & "' AND mt.INS_DATEMT < '" & TORTERIO.BLL.FMCommon.ToX14DateNulled(Now.AddMonths(1)) & "'" & vbCrLf

                ' This order decides the order in which rows are appended to each person's table,
                ' and so the order of lines in their mail.
                sqlquery &= "order by pers.DSTNRK,pers.IDENT" & vbCrLf

                ' Restricts the list to instances of the internal device inspection
                ' assignment.
                Dim dt As DataTable = ds.RunQuery(sqlquery, ds.GetNewParameter("@assignid", FixedGUIDs.IGP_Internes_Geraet_Pruefung_ASGUID))

                ' Maps a responsible person number to the HTML accumulated so far for that person.
                Dim Table As New Dictionary(Of String, String)

                Dim TableHeader As String = "<tr>" & vbCrLf
                TableHeader &= "<th>Gerät</th>" & vbCrLf
                TableHeader &= "<th>Fällig am</th>" & vbCrLf
                TableHeader &= "</tr>" & vbCrLf


                For Each datarow As DataRow In dt.Rows
                    ' This refers to the property, because the loop variable of the same name is
                    ' only in scope inside the inner loop. For example, "10;20" yields two lookups
                    ' per row, while the default "10" yields one.
                    Dim ResponsibleTypes As String() = ResponsibleType.Split(";")
                    For Each ResponsibleType As String In ResponsibleTypes
                        ' Here the device key comes from mt.PIDX_HID and not from the element
                        ' table.
                        Dim resp As DataTable = DOX.Framework.Core.DataResponsibles.SelectElementResponsiblesTable(ds, datarow("PIDX_HID"), ResponsibleType)
                        ' A person found under two types, or listed twice, gets the row appended
                        ' each time, so one device can appear more than once in their table.
                        If resp.Rows.Count > 0 Then
                            For Each dRow As Object In resp.Rows
                                ' The first sighting seeds the entry with the header, so each
                                ' table starts with exactly one header row.
                                If Not Table.ContainsKey(dRow("PNR")) Then
                                    Table.Add(dRow("PNR"), TableHeader)
                                End If

                                Table(dRow("PNR")) &= "<tr>" & vbCrLf
                                Table(dRow("PNR")) &= "<td>" & datarow("EL_NAME").ToString & "</td>" & vbCrLf
                                ' INS_DATEMT is stored in the X14 form used in the WHERE clause
                                ' and is converted back for display.
                                Table(dRow("PNR")) &= "<td>" & TORTERIO.BLL.FMCommon.ToReadableDate(TORTERIO.BLL.FMCommon.FromX14Date(datarow("INS_DATEMT"))) & "</td>" & vbCrLf
                                Table(dRow("PNR")) &= "</tr>"
                            Next
                        End If
                    Next
                Next

                ' Each key produces exactly one mail.
                For Each key As String In Table.Keys.ToArray

                    Dim emailSend As String = New String(key.ToCharArray)
                    m_TagData.Item("table") = Table(key)
                    ' The recipient address is resolved from the person number. Subject and
                    ' template are the same for everyone, and the AutoSend result for the
                    ' workflow's Bereich and SubBereich is passed through.
                    PMEMail.CreateEmail(ds, TORTERIO.BLL.FMCommon.GetEmailFromPNR(ds, emailSend, False, Nothing), "", "", MailFrom, SMTPServer, SMTPPort, SMTPUser, SMTPPass, Nothing, m_Param, m_TagData, wf.EventId, wf.EventId, PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich), "zu prüfende private Elektrogeräte", "Template\IGP_Pruefungen.htm", "")
                Next


                ' The commit happens only after every mail has been created, so one failure
                ' anywhere undoes the whole run.
                ds.CommitTransaction()
            Catch ex As Exception
                ' This undoes every write made through ds during this run, including mails already
                ' created for earlier recipients.
                ds.RollbackTransaction()

                Log.Error(ex.ToString, ex)
            End Try

        End If

        ' Closed is returned in every case, whether the configuration service is missing, the run
        ' succeeds or an exception occurs.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
