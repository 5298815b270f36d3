' Builds two HTML table-row fragments that summarise process-monitoring state and stores them in
' the workflow's tag data under "table" and "table2". Execute gets the "FM" data source from the
' configuration service and counts open events per Bereich. It then adds to each row the number
' and latest date of emails created in the last seven days, and appends one fixed row for the
' ATV__MailToCompany prefix. A second table checks a hard-coded set of Bereich/SubBereich pairs
' for open events and their latest change date. Without a configuration service nothing is built,
' and Closed is returned in both cases.
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports DOX.Framework.Core

<Serializable()> _
Public Class PMSummary
    Inherits System.Workflow.ComponentModel.Activity

    <NonSerialized()> _
    Friend Log As log4net.ILog

    ''' <summary>
    ''' Execute writes both generated fragments into this collection by key; it is excluded from
    ''' serialization of the activity.
    ''' </summary>
    <NonSerialized()> _
    Private m_TagData As Collections.Specialized.NameValueCollection = Nothing
    Protected Overloads Overrides Function Execute( _
    ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If configService IsNot Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Me.Log = log4net.LogManager.GetLogger(GetType(Wartung))

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wf IsNot Nothing Then
                ' Tag data is only fetched when the context yields a workflow.
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            ' The join uses LIKE, so Bereich and SubBereich values in the map table may carry
            ' wildcards. An open event (StatusNum below 40) that matches several map rows is
            ' counted once per match. AnzahlEmails and LastEmailDate are placeholder columns (0
            ' and the server time) that the loop below overwrites per row.
            Dim strSQL = "select ev.Bereich,count(*) as AnzahlAktiv,0 as AnzahlEmails,GETDATE() as LastEmailDate from T_PM_EVROOT_MAP as map" & vbNewLine
            strSQL &= "inner join T_PM_EVROOT as ev on ev.Bereich like map.Bereich and ev.SubBereich like map.SubBereich" & vbNewLine
            strSQL &= "where ev.StatusNum < 40" & vbNewLine
            strSQL &= "group by ev.Bereich" & vbNewLine
            Dim dt = ds.RunQuery(strSQL)
            For Each dr As DataRow In dt.Rows
                ' Selects emails whose EventId starts with the Bereich text. COUNT over no rows
                ' gives 0 and MAX gives NULL, so LastEmailDate then becomes DBNull and is rendered
                ' as an empty cell.
                strSQL = "select Count(*) as Anzahl,MAX(CRDATE) as LastEmailDate from T_PM_EMAIL WHERE EventId like @bereich and CRDATE >= @date"
                Dim params As New List(Of System.Data.Common.DbParameter)
                params.Add(ds.GetNewParameter("@bereich", dr("Bereich").ToString + "%"))
                ' Now.Date drops the time, so the window starts at midnight seven days back; run
                ' on a Wednesday, it covers everything since the previous Wednesday 00:00.
                params.Add(ds.GetNewParameter("@date", Now.Date.AddDays(-7)))
                Dim res = ds.RunQuery(strSQL, params.ToArray)
                If res IsNot Nothing AndAlso res.Rows.Count > 0 Then
                    dr("AnzahlEmails") = res.Rows(0)("Anzahl")
                    dr("LastEmailDate") = res.Rows(0)("LastEmailDate")
                End If
            Next
            ' Same email query for a fixed prefix; in LIKE each underscore matches any single
            ' character.
            strSQL = "select Count(*) as Anzahl,MAX(CRDATE) as LastEmailDate from T_PM_EMAIL WHERE EventId like @bereich and CRDATE >= @date"
            Dim params2 As New List(Of System.Data.Common.DbParameter)
            params2.Add(ds.GetNewParameter("@bereich", "ATV__MailToCompany%"))
            params2.Add(ds.GetNewParameter("@date", Now.Date.AddDays(-7)))
            Dim resHS = ds.RunQuery(strSQL, params2.ToArray)
            Dim anzahlHS As Integer = 0
            Dim lastemailHS As DateTime? = Nothing
            If resHS IsNot Nothing AndAlso resHS.Rows.Count > 0 Then
                anzahlHS = resHS.Rows(0)("Anzahl")
                ' MAX yields NULL when no email matched, which is kept as an empty Nullable rather
                ' than a date.
                lastemailHS = If(IsDBNull(resHS.Rows(0)("LastEmailDate")), Nothing, resHS.Rows(0)("LastEmailDate"))
            End If
            ' Commits the in-memory edits to the DataTable's row state only; nothing here writes
            ' them back to the database.
            dt.AcceptChanges()

            ' Only rows are emitted, starting with the header row; no enclosing table element is
            ' produced.
            Dim strTable = "<tr>" & vbNewLine
            strTable &= "<th>Bereich</th>" & vbNewLine
            strTable &= "<th>Anzahl aktiver Prozesse</th>" & vbNewLine
            strTable &= "<th>Anzahl erstellter Emails letzte Woche</th>" & vbNewLine
            strTable &= "<th>Letztes gesendetes Email</th>" & vbNewLine
            strTable &= "</tr>" & vbNewLine

            For Each dr As DataRow In dt.Rows
                strTable &= "<tr>" & vbNewLine
                strTable &= "<td>" & dr("Bereich").ToString & "</td>" & vbNewLine
                strTable &= "<td>" & dr("AnzahlAktiv").ToString & "</td>" & vbNewLine
                strTable &= "<td>" & dr("AnzahlEmails").ToString & "</td>" & vbNewLine
                If IsDBNull(dr("LastEmailDate")) Then
                    strTable &= "<td></td>" & vbNewLine
                Else
                    strTable &= "<td>" & dr("LastEmailDate").ToString & "</td>" & vbNewLine
                End If
                strTable &= "</tr>" & vbNewLine
            Next
            strTable &= "<tr>" & vbNewLine
            strTable &= "<td>ATV_MailToCompany</td>" & vbNewLine
            ' The active count for this fixed row is always written as 1, not queried.
            strTable &= "<td>1</td>" & vbNewLine
            strTable &= "<td>" & anzahlHS & "</td>" & vbNewLine
            If lastemailHS.HasValue Then
                strTable &= "<td>" & lastemailHS.Value & "</td>" & vbNewLine
            Else
                strTable &= "<td></td>" & vbNewLine
            End If
            strTable &= "</tr>" & vbNewLine
            m_TagData("table") = strTable


            ' Maps Bereich to (SubBereich to description); each inner entry produces exactly one
            ' row in the second table, in insertion order.
            Dim bereichesubs As New Generic.Dictionary(Of String, Generic.Dictionary(Of String, String))
            bereichesubs.Add("Rechte", New Generic.Dictionary(Of String, String))
            bereichesubs("Rechte").Add("CreateEvents", "Event für Rechtesystem Änderungen")

            bereichesubs.Add("System", New Generic.Dictionary(Of String, String))
            bereichesubs("System").Add("InvalidWF", "Bericht über ungültige Workflows")
            bereichesubs("System").Add("PMSummary", "Zusammenfassung")
            bereichesubs("System").Add("Mail", "Mail versand")

            bereichesubs.Add("UmweltmanagementRechtsregister", New Generic.Dictionary(Of String, String))
            bereichesubs("UmweltmanagementRechtsregister").Add("Gesamt", "Event für Umweltmanagement und Rechtsregister Änderungen")

            bereichesubs.Add("EnergiemanagementExterneEingabe", New Generic.Dictionary(Of String, String))
            bereichesubs("EnergiemanagementExterneEingabe").Add("EventCreator", "Event für externe Energieeingaben")

            Dim strTable2 = "<tr>" & vbNewLine
            strTable2 &= "<th>Beschreibung</th>" & vbNewLine
            strTable2 &= "<th>Status</th>" & vbNewLine
            strTable2 &= "<th>Letzte Aktivität</th>" & vbNewLine
            strTable2 &= "</tr>" & vbNewLine

            For Each bereich In bereichesubs
                Dim bbereich = bereich.Key
                For Each ssbereich In bereich.Value
                    Dim sbereich = ssbereich.Key
                    Dim desc = ssbereich.Value
                    ' Unlike the first query, Bereich and SubBereich are matched exactly here, and
                    ' only open events (StatusNum below 40) are returned.
                    strSQL = "select * from T_PM_EVROOT where Bereich = @bereich and SubBereich = @subereich and StatusNum < 40"
                    Dim lstParams As New List(Of System.Data.Common.DbParameter)
                    lstParams.Add(ds.GetNewParameter("@bereich", bbereich))
                    lstParams.Add(ds.GetNewParameter("@subereich", sbereich))
                    Dim resAktive = ds.RunQuery(strSQL, lstParams.ToArray)
                    Dim anz As Integer = 0
                    Dim date1 As DateTime? = Nothing
                    Dim activeInactive = ""
                    If resAktive IsNot Nothing Then
                        anz = resAktive.Rows.Count
                        If resAktive.Rows.Count > 0 Then
                            ' Keeps the latest CHDAT among the open events of this pair.
                            For Each dr As DataRow In resAktive.Rows
                                If date1.HasValue Then
                                    If date1 < dr("CHDAT") Then
                                        date1 = dr("CHDAT")
                                    End If
                                Else
                                    date1 = dr("CHDAT")
                                End If

                            Next
                        End If
                    End If
                    ' Turns the count into the status text: 0 gives "inaktiv", 1 gives "aktiv",
                    ' and for example 3 gives "3 aktive".
                    Select Case anz
                        Case 0
                            activeInactive = "inaktiv"
                        Case 1
                            activeInactive = "aktiv"
                        Case Is > 1
                            activeInactive = anz & " aktive"
                    End Select
                    strTable2 &= "<tr>" & vbNewLine
                    strTable2 &= "<td>" & desc & "</td>" & vbNewLine
                    strTable2 &= "<td>" & activeInactive & "</td>" & vbNewLine
                    ' The date cell stays empty when no open event exists.
                    strTable2 &= "<td>" & If(date1.HasValue, date1, "") & "</td>" & vbNewLine
                    strTable2 &= "</tr>" & vbNewLine
                Next
            Next
            m_TagData("table2") = strTable2


        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class
