' Mails each responsible person an HTML table of personnel changes that affect private electrical
' devices. Execute first stamps every unprocessed row of t_fms_person_changetracking with one
' database time. It then joins the stamped rows to devices in state 10 whose HID contains
' "PRIVAT-", and looks up each device's responsibles for every type listed in ResponsibleType. One
' table is built per responsible PNR and passed through the workflow's tag data to the mail
' template. All database work runs in one transaction, and the activity closes in every case.
Imports TORTERIO.PM.Runtime.ClientInterface
Imports DOX.Framework.Core
Imports log4net
Imports Begehung.Core
Imports System.Collections.Specialized
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel

<Serializable()> _
Public Class SendAenderungsaufforderung
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' The fields are NonSerialized, so they are empty after the activity is restored, and Execute
    ''' fills them again on each run.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As ILog
    <NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    <NonSerialized()> _
    Private m_Param As Object

    ''' <summary>
    ''' A ";"-separated list of responsible types, for example "10" or "10;20", whose holders get
    ''' the mail. The default is "10".
    ''' </summary>
    Public Shared ResponsibleTypeProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ResponsibleType", GetType(System.String), GetType(SendAenderungsaufforderung), New System.Workflow.ComponentModel.PropertyMetadata("10"))

    Public Property ResponsibleType() As System.String
        Get
            Return CType(MyBase.GetValue(ResponsibleTypeProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(ResponsibleTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns Closed in every case. A failure is logged and rolled back, not raised to the
    ''' workflow.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configservice As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If Not configservice Is Nothing Then
            Dim ds As TORTERIODataSource = configservice.GetOrCreateDatasource("FM")

            ' The logger is set here because the NonSerialized field is not restored with the
            ' activity.
            Log = Log4net.LogManager.GetLogger(GetType(SendAenderungsaufforderung))
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            If Not wf Is Nothing Then
                ' m_Param and m_TagData stay Nothing when no workflow is found in the context.
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            'Email Häppchen:
            Dim SMTPServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
            Dim SMTPPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
            Dim SMTPUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim SMTPPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
            Dim MailFrom As String = WorkflowHelper.GetAppSetting("MailFrom")

            Try
                ds.BeginTransaction()
                ' The open changes are marked first, all with the same time, and this run mails
                ' exactly those; a change recorded meanwhile stays open for the next run.
                Dim stamp As DateTime = CType(ds.RunQuery("SELECT GETDATE()").Rows(0)(0), DateTime)
                ' The filter on BEARBDAT = @stamp below uses this same server value, so it matches
                ' exactly the rows marked here.
                ds.ExcecuteNonQuery("UPDATE t_fms_person_changetracking set BEARBDAT = @stamp WHERE BEARBDAT is NULL", ds.GetNewParameter("@stamp", stamp))

                ' The nested CASE takes the first device flag that is not zero, in the order
                ' coffee machine, kettle, fridge, radio, lamp, user text. If no flag is set, it
                ' gives ''.
                Dim sqlquery As String = "SELECT pch.*,el.HID, " & vbCrLf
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
                ' The part after the last "-" of HID becomes the number. For HID "X-PRIVAT-0042",
                ' the reversed string is "2400-TAVIRP-X", charindex gives 5, and right(hid, 4)
                ' gives "0042".
                sqlquery &= "end + ', ' + pers_name + ',Nummer: ' +  right(el.hid,charindex('-',reverse(el.hid))-1) as Name" & vbCrLf
                sqlquery &= "from torterio_dox.OT_INTERNE_ELPRUEF as el" & vbCrLf
                sqlquery &= "inner join TORTERIO_DOX.PIDX as pidx on el.UID = pidx.UID" & vbCrLf
                ' A tracking row matches every device whose pers_pnr contains its IPA_PNR
                ' anywhere, not only an equal value.
                sqlquery &= "inner join t_fms_person_changetracking as pch on el.pers_pnr like '%' + pch.IPA_PNR + '%'" & vbCrLf
                sqlquery &= "where el.hid like '%PRIVAT-%' and pch.BEARBDAT = @stamp and pidx.[STATE] = 10" & vbCrLf
                ' Ordering by CHTYPE keeps each change type together, so the one-time section
                ' heading added below comes before all rows of that type for a recipient.
                sqlquery &= "order by pch.CHTYPE,pch.IPA_DSTNRK,pch.IPA_IDENT" & vbCrLf

                Dim dt As DataTable = ds.RunQuery(sqlquery, ds.GetNewParameter("@stamp", stamp))

                ' These are keyed by responsible PNR. Table holds that person's growing HTML. The
                ' three flags record whether the Ausgeschieden, Abteilungswechsel or Raumwechsel
                ' heading is already written.
                Dim Table As New Dictionary(Of String, String)
                Dim MailGesendet As New Dictionary(Of String, Boolean)
                Dim DstGesendet As New Dictionary(Of String, Boolean)
                Dim RaumGesendet As New Dictionary(Of String, Boolean)

                Dim TableHeader As String = "<tr>" & vbCrLf
                TableHeader &= "<th>Gerät</th>" & vbCrLf
                TableHeader &= "<th>Änderung</th>" & vbCrLf
                TableHeader &= "</tr>" & vbCrLf


                For Each datarow As DataRow In dt.Rows
                    ' Within the inner loop, ResponsibleType is the loop variable and no longer
                    ' the property. The property is split again for every data row.
                    Dim ResponsibleTypes As String() = ResponsibleType.Split(";")
                    For Each ResponsibleType As String In ResponsibleTypes
                        Dim resp As DataTable = DOX.Framework.Core.DataResponsibles.SelectElementResponsiblesTable(ds, datarow("HID"), ResponsibleType)
                        If resp.Rows.Count > 0 Then
                            For Each dRow As Object In resp.Rows
                                ' When a PNR is first seen, its table starts with the column
                                ' header and all three heading flags are false.
                                If Not Table.ContainsKey(dRow("PNR")) Then
                                    Table.Add(dRow("PNR"), TableHeader)
                                    MailGesendet.Add(dRow("PNR"), False)
                                    DstGesendet.Add(dRow("PNR"), False)
                                    RaumGesendet.Add(dRow("PNR"), False)
                                End If

                                Dim change As String = ""
                                ' For a CHTYPE other than DST, RAUM or AUS, no heading is added
                                ' and the change cell stays empty. AUS also leaves the change cell
                                ' empty.
                                Select Case datarow("CHTYPE").ToString.ToUpper
                                    Case "DST"
                                        If Not DstGesendet(dRow("PNR")) Then
                                            DstGesendet(dRow("PNR")) = True
                                            Table(dRow("PNR")) &= "<tr><th colspan=""2"" align=""right"">Abteilungswechsel</th></tr>"
                                        End If
                                        change = datarow("IPA_DSTNRK").ToString + " - " + datarow("LORVEMEX_DIENSTSTELLE").ToString
                                    Case "RAUM"
                                        If Not RaumGesendet(dRow("PNR")) Then
                                            RaumGesendet(dRow("PNR")) = True
                                            Table(dRow("PNR")) &= "<tr><th colspan=""2"" align=""right"">Raumwechsel</th></tr>"
                                        End If
                                        change = datarow("IPA_TUERSNR").ToString + " - " + datarow("LORVEMEX_RAUM").ToString
                                    Case "AUS"
                                        If Not MailGesendet(dRow("PNR")) Then
                                            MailGesendet(dRow("PNR")) = True
                                            Table(dRow("PNR")) &= "<tr><th colspan=""2"" align=""right"">Ausgeschieden</th></tr>"
                                        End If
                                End Select

                                ' A device row is appended once for each responsible it has, so
                                ' the same device can appear in several people's tables.
                                Table(dRow("PNR")) &= "<tr>" & vbCrLf
                                Table(dRow("PNR")) &= "<td>" & datarow("Name").ToString & "</td>" & vbCrLf
                                Table(dRow("PNR")) &= "<td>" & change & "</td>" & vbCrLf
                                Table(dRow("PNR")) &= "</tr>"
                            Next
                        End If
                    Next
                Next

                ' Each recipient gets exactly one mail. This covers every recipient who has at
                ' least one matching device.
                For Each key As String In Table.Keys.ToArray

                    Dim emailSend As String = New String(key.ToCharArray)
                    ' "table" is overwritten before each mail, so each mail shows only its
                    ' recipient's rows. The last table stays in the tag data after the loop.
                    m_TagData.Item("table") = Table(key)
                    ' The recipient address is resolved from the PNR. The subject and the HTML
                    ' template are fixed.
                    PMEMail.CreateEmail(ds, TORTERIO.BLL.FMCommon.GetEmailFromPNR(ds, emailSend, False, Nothing), "", "", MailFrom, SMTPServer, SMTPPort, SMTPUser, SMTPPass, Nothing, m_Param, m_TagData, wf.EventId, wf.EventId, PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich), "Änderungen bezüglich private Elektrogeräte", "Template\IGP_Aenderungsmeldungen.htm", "")
                Next

                ' If any step fails, the rollback undoes the mark, and the entries stay
                ' unprocessed.
                ds.CommitTransaction()
            Catch ex As Exception
                ' Rolling back clears the BEARBDAT stamp, so the same changes are picked up again
                ' on the next run.
                ds.RollbackTransaction()

                Log.Error(ex.ToString, ex)
            End Try

        End If

        Return ActivityExecutionStatus.Closed
    End Function

End Class
