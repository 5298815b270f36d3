' Builds two HTML tables from two stored procedures and creates one email per FDSM value found in
' the affected-elements result. The assignments table is the same in every mail. The
' affected-elements rows are split per FDSM into separate tables. Both tables reach the mail
' template through the workflow's tag data, under the keys tableverpflichtungen and
' tablebetroffen. Nothing happens unless both procedures exist. Failures are logged and reported
' as an error event, but the activity still closes.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports log4net
Imports System.Collections.Specialized
Imports System.Workflow.ComponentModel
Imports System.Data.Common
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
Public Class WI_EmailGueltigkeitsaenderungFDSM
    Inherits Activity


    ''' <summary>
    ''' m_TagData, m_Param and Log are filled on each Execute and are not serialized with the
    ''' activity.
    ''' </summary>
    <NonSerialized()> _
    Private m_TagData As NameValueCollection = Nothing
    <NonSerialized()> _
    Private m_Param As Object
    <NonSerialized()> _
    Friend Log As ILog

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim instanceService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If instanceService IsNot Nothing Then
            Dim ds As TORTERIODataSource = instanceService.GetOrCreateDatasource("FM")

            Log = LogManager.GetLogger(GetType(AppointmentEmailData))
            ds.TimeOut = 600
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' If no workflow is resolved, m_TagData stays Nothing and the first tag-data write
            ' below raises inside the Try, so the exception is only logged.
            If wf IsNot Nothing Then
                ' Gives the workflow an empty tag-data collection when it has none, before that
                ' data is read back into m_TagData.
                If wf.TagData Is Nothing Then
                    wf.TagData = New NameValueCollection
                End If
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            'Get CONFIG / SMTP Data
            Dim smtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
            Dim smtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
            Dim smtpUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim smtpPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
            Dim fromEmail As String = WorkflowHelper.GetAppSetting("MailFrom")

            Try
                ' If either procedure is missing, the activity closes without sending or logging
                ' anything.
                If FMCommon.ExistsDbObject(ds, "[TORTERIO_dox].[spGetMTAffectedElementsForFDSM]") Then 'Check function/SP
                    If FMCommon.ExistsDbObject(ds, "[TORTERIO_dox].[spGetMTAssignsForFDSM]") Then 'Check function/SP

                        Dim MTAssigns = ds.ExcecuteProcedureQuery("[TORTERIO_dox].[spGetMTAssignsForFDSM]")
                        Dim MTAffectedElements = ds.ExcecuteProcedureQuery("[TORTERIO_dox].[spGetMTAffectedElementsForFDSM]")

                        Log.Info("MTAssignsForFDSM Count: " & MTAssigns.Rows.Count)
                        Log.Info("MTAffectedElementsForFDSM Count: " & MTAffectedElements.Rows.Count)

                        'Tabelle 1 aufbauen
                        Dim tableverpflichtungen As String = "<tr>"
                        tableverpflichtungen += "<th>Elementtyp</th>"
                        tableverpflichtungen += "<th>Art</th>"
                        tableverpflichtungen += "<th>Kommentar/Tätigkeit</th>"
                        tableverpflichtungen += "<th>Grundlage</th>"
                        tableverpflichtungen += "<th>Gültig von</th>"
                        tableverpflichtungen += "<th>Gültig bis</th>"
                        tableverpflichtungen += "<th>Bemerkung zur Gültigkeit</th>"
                        tableverpflichtungen += "</tr>"

                        'Tabelle 2 aufbauen
                        Dim tablebetroffen As String = "<tr>"
                        ' This header row is the starting text for every per-FDSM table built
                        ' below.
                        tablebetroffen += "<th>Schlüssel</th>"
                        tablebetroffen += "<th>Elementtyp</th>"
                        tablebetroffen += "<th>Element</th>"
                        tablebetroffen += "</tr>"

                        'Vars
                        Dim mailCollect As New Dictionary(Of String, String)

                        'Tabelle 1 füllen
                        For Each assign As DataRow In MTAssigns.Rows
                            ' Every assignment becomes one row. A null GUELT_VON or GUELT_BIS
                            ' gives an empty cell; otherwise the value passes through its string
                            ' form and CDate and is shown as dd.MM.yyyy.
                            tableverpflichtungen += "<tr>"
                            tableverpflichtungen += "<td>" & assign("TYPE_NAME").ToString & "</td>"
                            tableverpflichtungen += "<td>" & assign("MTTYPE_TYPENAME").ToString & "</td>"
                            tableverpflichtungen += "<td>" & assign("COMMENT").ToString & "</td>"
                            tableverpflichtungen += "<td>" & assign("MTGRUNDLAGE_NAME").ToString & "</td>"
                            If IsDBNull(assign("GUELT_VON")) Then
                                tableverpflichtungen += "<td/>"
                            Else
                                tableverpflichtungen += "<td>" & CDate(assign("GUELT_VON").ToString()).ToString("dd.MM.yyyy") & "</td>"
                            End If
                            If IsDBNull(assign("GUELT_BIS")) Then
                                tableverpflichtungen += "<td/>"
                            Else
                                tableverpflichtungen += "<td>" & CDate(assign("GUELT_BIS").ToString()).ToString("dd.MM.yyyy") & "</td>"
                            End If
                            tableverpflichtungen += "<td>" & assign("GUELT_BEM").ToString & "</td>"
                            tableverpflichtungen += "</tr>"
                        Next
                        ' Written once, so every mail sent below carries the same assignments
                        ' table.
                        m_TagData("tableverpflichtungen") = tableverpflichtungen

                        'Tabelle 2 füllen
                        For Each affectedElement As DataRow In MTAffectedElements.Rows
                            ' mailCollect maps each FDSM value to its own table text, seeded with
                            ' the header row the first time that value appears. Rows with FDSM
                            ' values X, Y, X give two entries: X holds the header and two rows,
                            ' and Y holds the header and one row.
                            If Not mailCollect.ContainsKey(affectedElement("FDSM")) Then
                                mailCollect.Add(affectedElement("FDSM"), tablebetroffen)
                            End If

                            mailCollect(affectedElement("FDSM")) += "<tr>"
                            mailCollect(affectedElement("FDSM")) += "<td>" & affectedElement("PIDX_HID").ToString & "</td>"
                            mailCollect(affectedElement("FDSM")) += "<td>" & affectedElement("NAME").ToString & "</td>"
                            mailCollect(affectedElement("FDSM")) += "<td>" & affectedElement("Objektname").ToString & "</td>"
                            mailCollect(affectedElement("FDSM")) += "</tr>"
                        Next

                        'Mail Verschicken
                        For Each current As String In mailCollect.Keys.ToArray
                            ' The key is used as a PNR to look up the recipient address through
                            ' GetEmailFromPNR.
                            Dim id As String = New String(current.ToCharArray)
                            ' Overwritten before each CreateEmail call, so the shared m_TagData
                            ' carries only the current FDSM's table when that mail is created.
                            m_TagData("tablebetroffen") = mailCollect(current)

                            ' Mails are created one after another with no transaction opened here,
                            ' so a failure part-way keeps the earlier mails and skips the rest.
                            PMEMail.CreateEmail(ds, FMCommon.GetEmailFromPNR(ds, id, False, Nothing), String.Empty, "facility.mail@agency.example", fromEmail, smtpServer, smtpPort, smtpUser, smtpPass, Nothing, m_Param, m_TagData, wf.EventId, wf.EventId, PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich), "RKV-View Prozessmanagement (Veränderung Gültigkeit Verpflichtungen)", "Template\WI_Gueltigkeitsaenderung.htm", String.Empty)
                        Next
                    End If
                End If
            Catch ex As Exception
                ' The exception is always logged, while the error event needs a resolved workflow.
                Log.Error(ex.Message, ex)
                If wf IsNot Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)

                End If
            End Try
        End If


        Return ActivityExecutionStatus.Closed
    End Function

End Class
