' Runs as a workflow step that loads the order named by the workflow parameter from the "FM" data
' source and fills the workflow's tag-data collection with the values a status notification needs:
' location and room text, dates, remarks, closed flags, names, a status message, position lists,
' attachment IDs and recipient addresses. One combination of area and status is handled
' separately: a briefing report is generated, the status is advanced, and the step ends without
' filling any tag data. Along the way it also updates the linked ticket row in OT_TICKETS. When
' the order reaches a closed state, it raises a TicketClosed event. The parameter and the tag data
' are read once at the start, and every later step reads from or writes into these two fields.
Imports System.Workflow.ComponentModel
Imports TORTERIO.PM.Runtime.ClientInterface


<Serializable()> _
Public Class ATVStatusChanged : Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Both fields are excluded from serialization, so they carry nothing across persistence and
    ''' are reassigned from the workflow on each execution.
    ''' </summary>
    <NonSerialized()>
    Private m_Param As TORTERIO.BLL.Auftrag

    <NonSerialized()>
    Private m_TagData As Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' Without the configuration service the whole body is skipped and the step simply closes.
        Dim MyConfService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not MyConfService Is Nothing Then
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = MyConfService.GetOrCreateDatasource("FM")

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                ' The reload runs before the parameter and tag data are fetched, so both are read
                ' after it has happened.
                WorkflowHelper.ReloadEventParam(executionContext)

                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            Dim obj As DataRowView = BLL.FMAuftragsverwaltung.GetAuftragFromID(ds, m_Param.ID)
            Dim strRaum As String = ""

            ' The area and status here are read from the database row, not from the parameter. If
            ' report creation or the status update throws, the error is logged and execution falls
            ' through to the normal notification path.
            If obj("Bereich") = 30000 AndAlso obj("StatusNum") = 30100 Then
                'Unterweisng Bearbeiten
                Try
                    Dim ReportsPath As String = WorkflowHelper.GetAppSetting("ReportsPath", "Reports\")
                    ' Path.Combine returns the setting unchanged when it is already an absolute
                    ' path; otherwise it resolves relative to the application directory.
                    ReportsPath = IO.Path.Combine(My.Application.Info.DirectoryPath, ReportsPath)
                    BLL.FMAuftragsverwaltung.CreateReportUnterweisungAndAppendAsDocument(ds, ReportsPath, m_Param.ID)
                    ' 10050 is written as the new status, and the CHUID value from the row is
                    ' passed along with it.
                    BLL.FMAuftragsverwaltung.UpdateAuftragStatus(ds, m_Param.ID, 10050, obj("CHUID")) 'Neuer Status "unterwiesen"
                    Return ActivityExecutionStatus.Closed
                Catch ex As Exception
                    LogHandler.LogError(GetType(ATVStatusChanged), "Fehler beim erstllen des Unterweisungberichts.", ex)
                End Try
            End If

            ' The entry is cleared first, so a failure in any conversion below leaves it empty
            ' instead of holding a stale value.
            m_TagData("StandortText") = ""
            Try
                Dim standortText As String = ""
                Dim standort As New BLL.LiegConverter
                Dim objconv As New BLL.ObjConverter
                Dim rconv As New BLL.RaumConverter
                standort.Ds = ds
                objconv.Ds = ds
                rconv.Ds = ds

                ' The three parts are joined as "part1 - part2 - part3" from 6- and 10-character
                ' prefixes of Standort plus the full value. A shorter Standort makes Substring
                ' throw, the catch swallows it, and StandortText stays empty.
                standortText &= standort.Convert(obj("Standort").Substring(0, 6), GetType(String), Nothing, Nothing) & " - "
                standortText &= objconv.Convert(obj("Standort").Substring(0, 10), GetType(String), Nothing, Nothing) & " - "
                standortText &= rconv.Convert(obj("Standort"), GetType(String), Nothing, Nothing)

                m_TagData("StandortText") = standortText
            Catch ex As Exception

            End Try

            m_TagData("Standort") = obj("Standort").ToString

            ' The floor and room lookup only happens for Standort values longer than 14
            ' characters.
            If obj("Standort").ToString.Length > 14 Then

                Dim intOG As Integer
                ' The third dash-separated segment is read as a floor code relative to 100. For
                ' example, 98 gives "2.UG ", 100 gives "EG " and 103 gives "3.OG ". A non-numeric
                ' segment adds no floor prefix.
                If Integer.TryParse(obj("Standort").Split("-")(2), intOG) Then
                    Select Case intOG
                        Case Is < 100
                            strRaum &= (100 - intOG).ToString & ".UG "
                        Case Is = 100
                            strRaum &= "EG "
                        Case Is > 100
                            strRaum &= (intOG - 100).ToString & ".OG "
                    End Select
                End If

                ' The room label falls back from the door number to the room book number to the ID
                ' itself, whichever is first non-empty. Quotes are doubled to keep the SQL literal
                ' intact, and the label is appended after the floor prefix, e.g. "3.OG " plus the
                ' label.
                Dim res As DataTable = ds.RunQuery("SELECT case when TUERSNR<>'' then TUERSNR else case when RAUMBUCHNUMMER<>'' then RAUMBUCHNUMMER else RKV_ID end end Raum FROM QRR_RAUM WHERE RKV_ID='" & obj("Standort").ToString.Replace("'", "''") & "'")
                If Not res Is Nothing AndAlso res.Rows.Count > 0 Then strRaum &= res.Rows(0)("Raum").ToString
                m_TagData("raum") = strRaum
            Else
                m_TagData("raum") = ""
            End If

            If Not IsDBNull(obj("Erledigungsdatum")) Then
                ' Dates are formatted as dd.MM.yyyy. When no completion date is stored, today's
                ' date is used.
                m_TagData("erledigung") = CDate(obj("Erledigungsdatum")).ToString("dd.MM.yyyy")
            Else
                m_TagData("erledigung") = Now.ToString("dd.MM.yyyy")
            End If

            m_TagData("statusbem") = obj("StatusBem").ToString

            m_TagData("techbem") = obj("TechBemerkung").ToString

            ' A closed state sets all three flags. Otherwise the technical and business flags are
            ' checked separately. Each flag is stored as the string "True" or "False".
            If BLL.FMAuftragsverwaltung.IsClosedState(ds, obj("StatusNum")) Then
                m_TagData("IsClosed") = True.ToString
                m_TagData("IsTechnicallyClosed") = True.ToString
                m_TagData("IsBusinessClosed") = True.ToString
            Else
                m_TagData("IsClosed") = False.ToString
                m_TagData("IsTechnicallyClosed") = BLL.FMAuftragsverwaltung.IsTechnicallyClosedState(ds, obj("StatusNum")).ToString
                m_TagData("IsBusinessClosed") = BLL.FMAuftragsverwaltung.IsBusinessClosedState(ds, obj("StatusNum")).ToString
            End If

            'Auftraggeberdaten
            Dim r As DataRow = If(m_Param.Auftraggeber <> String.Empty AndAlso m_Param.Auftraggeber <> ";", BLL.FMCommon.GetPerson(ds, m_Param.Auftraggeber.TrimEnd(";"c)), Nothing)
            Dim AuftraggeberString As String = String.Empty
            ' The parts are joined with spaces and then trimmed, so missing parts do not leave
            ' leading or trailing blanks.
            If Not r Is Nothing Then
                AuftraggeberString = r("AKGRK").ToString.Trim & " " & r("FNAM").ToString.Trim & " " & r("VNAM").ToString.Trim
                AuftraggeberString = AuftraggeberString.Trim
            End If

            Dim bearbeiterString As String = ""
            If m_Param.Bearbeiter <> String.Empty Then
                ' Bearbeiter is a semicolon-separated list. Empty entries and unknown persons are
                ' skipped. For "A;B;" the result is "NameA, NameB", because the trailing ", " is
                ' trimmed afterwards.
                Dim sbearbeiter() As String = m_Param.Bearbeiter.Split(";"c)
                For Each bearbeiter As String In sbearbeiter
                    If bearbeiter <> String.Empty Then
                        Dim person As DataRow = BLL.FMCommon.GetPerson(ds, bearbeiter)
                        If Not person Is Nothing Then
                            bearbeiterString &= (person("AKGRK").ToString.Trim & " " & person("FNAM").ToString.Trim & " " & person("VNAM").ToString.Trim).Trim & ", "
                        End If
                    End If
                Next
                bearbeiterString = bearbeiterString.TrimEnd(","c, " "c)
            End If


            Dim meldung As String = ""
            Dim strType As String = "Auftraggeber"
            ' The message is chosen by the parameter's status. 80 switches the notification type
            ' to "Urgenz" and leaves the message empty, and any unlisted status also gets an empty
            ' message.
            Select Case m_Param.StatusNum
                Case 20
                    ' The plural wording is chosen when the joined names contain a comma, meaning
                    ' more than one worker was resolved.
                    meldung = "Ihr Auftrag wird derzeit von " & If(bearbeiterString.Contains(","), "den Mitarbeitern ", "Mitarbeiter ") & bearbeiterString & " bearbeitet."
                Case 40
                    If m_Param.Endedatum <> String.Empty Then
                        ' Whether the date sentence is used depends on the parameter's Endedatum,
                        ' but the date text itself comes from the "endedatum" tag entry, which is
                        ' not set in this method.
                        meldung = "Ihr Auftrag wird voraussichtlich am " & m_TagData("endedatum") & " weiterbearbeitet, sofern die Genehmigung eingelangt ist."
                    Else
                        meldung = "Ihr Auftrag wird weiterbearbeitet, sobald die Genehmigung eingelangt ist."
                    End If
                Case 30
                    If m_Param.Endedatum <> String.Empty Then
                        meldung = "Ihr Auftrag wird voraussichtlich am " & m_TagData("endedatum") & " weiterbearbeitet, sofern die Ersatzteile eingelangt sind."
                    Else
                        meldung = "Ihr Auftrag wird weiterbearbeitet, sobald die Ersatzteile eingelangt sind."
                    End If
                Case 60
                    meldung = "Ihr Auftrag ist erledigt."
                Case 80
                    strType = "Urgenz"
                Case 100
                    meldung = "Ihr Auftrag wurde an die zuständige Fremdfirma weitergeleitet."
                Case 31
                    meldung = "Der Bestellvorgang wurde eingeleitet."
            End Select

            ' Write-back is opt-in through a tag entry compared case-insensitively with "true".
            ' Any failure here is swallowed so the notification continues.
            If Not m_TagData("WriteBackKategorie") Is Nothing AndAlso m_TagData("WriteBackKategorie").ToLower = "true" Then
                Try
                    ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_TICKETS SET kat='" & BLL.FMAuftragsverwaltung.GetKatByID(ds, obj("Kategorie")).ToString.Replace("'", "''") & "' WHERE AT_ID=" & m_Param.ID)
                Catch ex As Exception

                End Try
            End If

            If Not m_TagData("WriteBackBearbeiter") Is Nothing AndAlso m_TagData("WriteBackBearbeiter").ToLower = "true" Then
                Try
                    ' Only the first entry of the semicolon-separated Bearbeiter list is written
                    ' back.
                    ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_TICKETS SET Bearbeiter='" & m_Param.Bearbeiter.Split(";"c)(0).Replace("'", "''") & "' WHERE AT_ID=" & m_Param.ID)
                Catch ex As Exception

                End Try
            End If

            Dim dtAuftragsPos As DataTable = BLL.FMAuftragsverwaltung.GetAuftraege(ds, m_Param.ID, True, String.Empty, String.Empty, False, 0)
            If m_TagData.AllKeys.Contains("posbemerkungtyp") Then
                ' Only positions of the requested type are used, sorted by start date. Rows
                ' without a start date are left out, and each kept row becomes "<u>dd.MM.yyyy:</u>
                ' remark" followed by CRLF.
                Dim drows() As DataRow = dtAuftragsPos.Select("Typ = '" & m_TagData("posbemerkungtyp") & "'", "Beginndatum")
                Dim PosBem As String = ""
                For Each row As DataRow In drows
                    If Not IsDBNull(row("Beginndatum")) Then
                        PosBem &= "<u>" & CDate(row("Beginndatum")).ToString("dd.MM.yyyy") & ":</u> " & row("Bemerkung").ToString & vbCrLf
                    End If
                Next
                m_TagData("posbemerkung") = PosBem
            End If

            If Not dtAuftragsPos Is Nothing AndAlso dtAuftragsPos.Rows.Count > 0 Then
                Dim PosMeld As String = ""
                ' All positions are listed in order of their order number. A row without a start
                ' date contributes just its short title, with no date prefix.
                For Each row As DataRow In From posRow As DataRow In dtAuftragsPos.Rows Order By posRow("Auftragsnummer")
                    If Not IsDBNull(row("Beginndatum")) Then
                        PosMeld &= "<u>" & CDate(row("Beginndatum")).ToString("dd.MM.yyyy") & ":</u> " & row("Kurztitel").ToString & vbCrLf
                    Else
                        PosMeld &= row("Kurztitel").ToString & vbCrLf
                    End If
                Next
                m_TagData("statusmeldung") = PosMeld
            End If

            Dim tabDoku1 As DataTable = BLL.FMDocuments.SelectDocuments(ds, BLL.Documents.DocumentHelper.DocumentKeyType.AuftragsNummer, obj("Auftragsnummer"))
            ' Both lookups use the order number, once under each key type. The results are merged
            ' into one table, or the second table is used alone when the first is Nothing.
            Dim tabDoku2 As DataTable = BLL.FMDocuments.SelectDocuments(ds, BLL.Documents.DocumentHelper.DocumentKeyType.RKVID, obj("Auftragsnummer"))

            If Not tabDoku2 Is Nothing Then
                If Not tabDoku1 Is Nothing Then
                    tabDoku1.Merge(tabDoku2)
                Else
                    tabDoku1 = tabDoku2
                End If
            End If

            If Not tabDoku1 Is Nothing AndAlso tabDoku1.Rows.Count > 0 Then
                Dim emlCounter As Integer = 1
                For Each Row As DataRow In tabDoku1.Rows
                    ' Appending ";" lets a keyword at the very end of the list match just like one
                    ' followed by a separator. The comparison ignores case and surrounding spaces.
                    If (Row("Schlagwoerter").ToString.Trim().ToLower() & ";").Contains("emailanhang;") Then
                        ' Matching documents are numbered in row order as ATT_DocIDs1, ATT_DocIDs2
                        ' and so on. Existing keys are overwritten.
                        Dim AttLabel As String = "ATT_DocIDs" & emlCounter
                        If Not m_TagData.AllKeys.Contains(AttLabel) Then
                            m_TagData.Add(AttLabel, Row("ID"))
                        Else
                            m_TagData(AttLabel) = Row("ID")
                        End If
                        emlCounter += 1
                    End If
                Next
            End If

            ' The external status text is written on every run. The closed handling below uses the
            ' parameter's status rather than the row's status.
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_TICKETS SET Status_Ext='" & BLL.FMAuftragsverwaltung.GetStatusByNum(ds, m_Param.StatusNum).Replace("'", "''") & "' WHERE AT_ID=" & m_Param.ID)
            If BLL.FMAuftragsverwaltung.IsClosedState(ds, m_Param.StatusNum) Then
                ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.OT_TICKETS SET Status='Abgeschlossen' WHERE AT_ID=" & m_Param.ID)
                Dim ticket As DataRow = BLL.FMTicketLayer.GetTicketByAuftragID(ds, m_Param.ID)
                If Not ticket Is Nothing Then
                    ' The event is raised only when a ticket is linked to this order.
                    PMClient.CreateEventAbortExsisting(ds, "Ticketing", "TicketClosed", ticket("ID"), Nothing, 0)
                End If
            End If

            ' For a normal notification, the client address goes to "email", the executor to
            ' "emailausf" and the worker to "emailbearb".
            Select Case strType
                Case "Auftraggeber"
                    m_TagData("auftraggeber") = AuftraggeberString
                    m_TagData("bearbeiter") = bearbeiterString
                    m_TagData("status") = BLL.FMAuftragsverwaltung.GetStatusByNum(ds, m_Param.StatusNum)
                    m_TagData("meldung") = meldung
                    If m_Param.Auftraggeber <> String.Empty Then
                        m_TagData("email") = BLL.FMCommon.GetEmailFromPNR(ds, m_Param.Auftraggeber.TrimEnd(";"c), True, Nothing)
                    Else
                        m_TagData("email") = ""
                    End If
                    m_TagData("emailausf") = BLL.FMCommon.GetEmailFromPNR(ds, obj("Ausfuehrende").ToString, False, "")
                    If m_Param.Bearbeiter <> String.Empty Then
                        m_TagData("emailbearb") = BLL.FMCommon.GetEmailFromPNR(ds, m_Param.Bearbeiter.TrimEnd(";"c), True, Nothing)
                    Else
                        m_TagData("emailbearb") = ""
                    End If
                ' For an urgency, the roles swap: the worker address becomes "email" and the
                ' client address goes to "emaila".
                Case "Urgenz"
                    'wenn beim urgieren (80) bearbeiter drinnen steht, dann diesen als an empfänger eintragen
                    If m_Param.Bearbeiter <> String.Empty Then
                        m_TagData("email") = BLL.FMCommon.GetEmailFromPNR(ds, m_Param.Bearbeiter.TrimEnd(";"c), True, Nothing)
                    Else
                        m_TagData("email") = ""
                    End If
                    If m_Param.Auftraggeber <> String.Empty Then
                        m_TagData("emaila") = BLL.FMCommon.GetEmailFromPNR(ds, m_Param.Auftraggeber.TrimEnd(";"c), True, Nothing)
                    Else
                        m_TagData("emaila") = ""
                    End If
            End Select
            ' "send" records which of the two notification types was prepared.
            m_TagData("send") = strType

        End If

        ' This status is returned even when the configuration service is missing.
        Return ActivityExecutionStatus.Closed
    End Function
End Class
