' Two Windows Workflow activities scan open environmental-register items in the "FM" data source
' and send escalating reminder mails for each item whose dates have been reached. Each Execute
' runs one SQL query and loops over its rows. For each row it skips items that are not active or
' not released, removes people who already acknowledged the item, compares today with dates
' derived from Termin and Erinnerung to pick one reminder stage, and hands a templated mail to
' PMEMail.CreateEmail. A per-item, per-stage key checked with PMEMail.EmailExists keeps a stage
' from being mailed twice. The first class has four stages and widens its recipient list as the
' stage rises; the second resolves PNR lists in SQL and has two stages.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports System.Workflow.Activities

''' <summary>
''' Workflow activity; it is marked Serializable so the runtime can persist it with the workflow
''' instance.
''' </summary>
<Serializable()> _
Public Class SendUmweltRRMails
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' This prefix sits inside every deduplication key; for example, an item with AutoID 57 at
    ''' stage 3 gets the key "57_UwmRR_3".
    ''' </summary>
    Const UmwRR As String = "UwmRR"
    ''' <summary>
    ''' Makes one pass over all matching items per run. Nothing carries over between runs in this
    ''' class, so repeat suppression rests only on EmailExists.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' termin and tags are only filled when the workflow instance is found. termin is replaced
        ' for every row, while tags is one collection that every row writes into.
        Dim termin As TORTERIO.BLL.PM.Parameters.Termin = Nothing
        Dim tags As Collections.Specialized.NameValueCollection = Nothing

        ' Without the configuration service the whole body is skipped, and the activity still
        ' closes without sending anything.
        Dim ws As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' The logger is obtained for the UwmClosed type, so these entries appear under that
        ' logger.
        Dim Logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(UwmClosed))
        Logger.Info("Beginn Umwelt")

        If ws IsNot Nothing Then

            Dim wfi As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wfi IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                termin = WorkflowHelper.GetParamFromWorkflow(wfi)
                tags = WorkflowHelper.GetTagDataFromWorkflow(wfi)
            End If

            ' All queries and lookups in this run go through the "FM" data source obtained here.
            Dim ds As TORTERIODataSource = ws.GetOrCreateDatasource("FM")

            ' Joins each item to its catalog definition (cat) and to the item it references (def).
            ' The referenced item supplies the obligation text as relver, and the catalog supplies
            ' LiegID, which is used in the Termin key below.
            Dim Sql = "select items.*, def.RelevanteVerpflichtung as relver, cat.LiegID as CAT_LiegID from  T_UMW_ITEMS as items" & vbNewLine
            Sql += "inner join T_UMW_DEFINITIONEN as cat on items.CatalogID = cat.AutoID" & vbNewLine
            Sql += "inner join T_UMW_ITEMS as def on items.ItemIDRef = def.AutoID --and items.CatalogIDRef = def.CatalogID" & vbNewLine
            ' Keeps only unacknowledged items that have both a Termin and an Erinnerung, limited
            ' to fixed BerID values on the item and on its referenced item. isnull makes NULL
            ' count as 0 or empty.
            Sql += "where items.BerID=230 and def.BerID=130 and isnull(items.Quittiert,0)=0 and isnull(items.termin,'')<>'' and isnull(items.erinnerung,'')<>''" & vbNewLine
            ' Excludes items or catalogs marked 'del'; a NULL status counts as not deleted.
            Sql += "and isnull(items.Status,'') <> 'del' and isnull(cat.Status,'') <> 'del'" & vbNewLine
            ' Compares the dates as text against '2024', keeping rows where either date sorts at
            ' or after that string.
            Sql += "and (items.Termin>='2024' or items.Erinnerung>='2024')" & vbNewLine
            ' Latest reminder dates come first. The order only affects the sequence of mails and
            ' log lines, since each row is handled on its own.
            Sql += "order by items.Erinnerung desc" & vbNewLine

            Dim row As DataRow
            Dim tbl = ds.RunQuery(Sql)
            For Each row In tbl.Rows

                ' Active and released are checked separately for each item through further
                ' lookups. Because of OrElse, the release state is not queried for an item that is
                ' inactive.
                If FMCommon.UwmRRItemActive(ds, row("AutoID")) = False OrElse FMCommon.UwmRRItemFreigegeben(ds, row("AutoID")) = False Then
                    ' Writes into the shared tag collection. Nothing in the loop removes the value
                    ' again, so it stays present for later rows.
                    tags("ItemState") = "Inactive"
                    Continue For
                End If
                Dim bearbeiter = FMCommon.GetCatVerantwortung(ds, row("AutoID")) 'falscher Name in der Funktion aber es wird der Bearbeiter gesucht
                Logger.Info("Bearbeiter: " & bearbeiter)
                ' The same lookup with the flag set returns the responsible list instead of the
                ' assignee list.
                Dim verantwortung = FMCommon.GetCatVerantwortung(ds, row("AutoID"), True)
                Logger.Info("Verantwortlicher: " & verantwortung)

                ' Entries that already acknowledged this item; below they are removed from both
                ' recipient lists.
                Dim bearbeiter_quit = FMCommon.GetBearbeiterQuittiert(ds, row("AutoID"))
                Logger.Info("Quittierte Bearbeiter: " & Join(bearbeiter_quit.ToArray(), ";"))

                ' Resolution runs only when the field has content, so an empty assignee field
                ' stays empty and yields no assignee recipients.
                If Not String.IsNullOrWhiteSpace(bearbeiter) Then   'PNR's auflösen
                    bearbeiter = FMCommon.ResolvePnrs(ds, bearbeiter)
                    Logger.Info("Bearbeiter_Aufgelöst: " & bearbeiter)
                End If
                If Not String.IsNullOrWhiteSpace(verantwortung) Then   'PNR's auflösen
                    ' A ";" is appended before resolving, matching the terminated form that is
                    ' built for the acknowledged list below.
                    verantwortung = FMCommon.ResolvePnrs(ds, verantwortung & ";")
                    Logger.Info("Verantwortlicher_Aufgelöst: " & verantwortung)
                End If

                ' Joins the acknowledged entries into one ";"-terminated string, adding a
                ' separator only where one is missing; for example, {"A1", "B2;"} becomes
                ' "A1;B2;".
                Dim bearQuit_a As String = String.Empty
                For Each tmp In bearbeiter_quit
                    bearQuit_a += tmp
                    If Not tmp.EndsWith(";") Then bearQuit_a += ";"
                Next


                ' Resolved the same way as the assignees, so the membership test below compares
                ' values of the same form.
                bearQuit_a = FMCommon.ResolvePnrs(ds, bearQuit_a)
                Logger.Info("BearbeiterQuit_Aufgelöst: " & bearQuit_a)

                ' RemoveEmptyEntries drops the blanks that trailing or doubled separators would
                ' otherwise leave.
                Dim bearbeiter_quit_liste As List(Of String) = bearQuit_a.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).ToList()

                Dim bearbeiterText As String = ""
                Dim verantwortlicherText As String = ""
                ' Keeps each assignee not yet in the acknowledged list. For example, "A1;B2;C3"
                ' with A1 acknowledged gives "B2;C3;", which is trimmed to "B2;C3" below. Contains
                ' needs an exact, case-sensitive match.
                For Each pnr In bearbeiter.Split(";")
                    If pnr <> String.Empty Then
                        If bearbeiter_quit_liste.Contains(pnr) = False Then
                            bearbeiterText += pnr & ";"
                        End If
                    End If
                Next
                ' Filters the responsible list the same way. Its text keeps the trailing ";"
                ' because only bearbeiterText is trimmed.
                For Each pnr In verantwortung.Split(";")
                    If pnr <> String.Empty Then
                        If bearbeiter_quit_liste.Contains(pnr) = False Then
                            verantwortlicherText += pnr & ";"
                        End If
                    End If
                Next

                bearbeiterText = bearbeiterText.TrimEnd(";")
                Dim BEARBEITER_EMAIL = FMCommon.GetEmailFromPNR(ds, bearbeiterText)                 'PNR's auflösen
                Dim VERANTWORTLICHER_EMAIL = FMCommon.GetEmailFromPNR(ds, verantwortlicherText)     'PNR's auflösen
                ' The department is derived from the remaining assignees, and its office address
                ' is added to the recipients of stages 3 and 4.
                Dim Abteilung_Id As String = FMCommon.GetAbtIdFromPNR(ds, bearbeiterText)
                Dim DIENSTSTELLE_EMAIL As String = FMCommon.GetDienststelleEmailFromAbtId(ds, Abteilung_Id)
                Dim catalogId As Integer = FMCommon.GetUmwCatalogID(ds, row("AutoID"))
                ' Administrator of the item's catalog for the legal-register search area; this
                ' person is mailed only at stage 4.
                Dim dbVerwalter = FMCommon.GetVerwalter(ds, catalogId, PM.Parameters.SuchbereichNumbers.Rechtsregister)
                Dim dbVerwalter_EMAIL = FMCommon.GetEmailFromPNR(ds, dbVerwalter)
                tags("umsetzung") = FMCommon.GetUmwUmsetzung(ds, row("AutoID"))

                ' Today and the derived thresholds are strings compared as text. Their order
                ' matches calendar order only while they all share the fixed-width format that
                ' ToX8Date produces and the columns hold.
                Dim TODAY_X8 As String = FMCommon.ToX8Date(Now)
                Dim Erinnerung = row("Erinnerung")
                ' Worked example: if FromX8Date reads Termin as 1 March, the value 14 days before
                ' is 16 February and the value 5 days later is 6 March.
                Dim _14_days_before As String = FMCommon.ToX8Date(FMCommon.FromX8Date(row("Termin")).AddDays(-14))
                Dim TerminWert = row("Termin")
                Dim _5_days_later As String = FMCommon.ToX8Date(FMCommon.FromX8Date(row("Termin")).AddDays(+5))


                ' Builds a new Termin per row, replacing the one taken from the workflow. Its key
                ' chains LiegID, CatalogID, CatalogOID, CatalogUID and ItemIDRef with fixed
                ' markers. The reminder time is Erinnerung padded with "000000" to the
                ' 14-character form that FromX14Date reads.
                termin = New TORTERIO.BLL.PM.Parameters.Termin(String.Empty, "Umweltmanagement Erinnerung", "UmweltmanagementRechtsregister", "UwmErinnerung", row("AutoID"), row("CAT_LiegID").ToString() + "-C" + row("CatalogID").ToString() + "-COG" + row("CatalogOID").ToString() + "-CUG" + row("CatalogUID").ToString() + "-ID" + row("ItemIDRef").ToString(), row("Erinnerung").ToString() & "000000")
                ' The due date is padded the same way; the next lines format it as dd.MM.yyyy for
                ' the template.
                termin.ErledigungsDT = row("Termin").ToString() & "000000"
                tags("bereich") = "UmweltmanagementRechtsregister"
                tags("beschreibung") = row("relver").ToString
                ' The name tag is cleared on every row so no earlier value reaches the template.
                tags("name") = ""
                tags("erledigungsdt") = FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy")


                Dim SendMail As Boolean = False
                Dim Receiver As String = ""
                Dim EventID As String = ""
                ' SMTP settings and the sender are read from the application settings on every row
                ' and passed unchanged to CreateEmail.
                Dim SMTPServer = WorkflowHelper.GetAppSetting("SMTPServer")
                Dim SMTPPort = WorkflowHelper.GetAppSetting("SMTPPort")
                Dim SMTPUser = WorkflowHelper.GetAppSetting("SMTPUser")
                Dim SMTPPass = WorkflowHelper.GetAppSetting("SMTPPass")
                Dim MailFrom = WorkflowHelper.GetAppSetting("MailFrom")
                ' Stages are tested from most to least urgent, and only the first condition
                ' reached is considered, so if that stage's mail already exists no lower stage is
                ' sent. With Termin on 1 March: today 10 March gives stage 4, 3 March gives stage
                ' 3, 20 February gives stage 2, an earlier day on or after Erinnerung gives stage
                ' 1, and a day before Erinnerung gives none.
                If TODAY_X8 >= _5_days_later Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_4") = False Then
                        ' The same key is given to CreateEmail as its event id. The check
                        ' therefore depends on that created mail being found later under this key.
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_4"
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">ACHTUNG</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">- Ihr Eintrag im FM-System ist seit 5 Tagen überfällig, eine</FONT><U> <FONT SIZE=2 FACE=""Arial"">SOFORTIGE Erledigung ist erforderlich</FONT></U><FONT SIZE=2 FACE=""Arial"">!</FONT></B>"

                        tags("hinweis") = vorlageText
                        ' Stage 4 has the widest recipient set. Separators become commas, and an
                        ' empty address lookup leaves adjacent commas.
                        Receiver = BEARBEITER_EMAIL & ";" & VERANTWORTLICHER_EMAIL & ";" & DIENSTSTELLE_EMAIL & ";" & dbVerwalter_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If

                ElseIf TODAY_X8 >= TerminWert Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_3") = False Then
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_3"
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">ENDE der FRIST</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">- Die Quittierung der Rechtsvorschrift im FM-System ist heute fällig,</FONT><U> <FONT SIZE=2 FACE=""Arial"">wir ersuchen Sie um UMGEHENDE Erledigung</FONT></U><FONT SIZE=2 FACE=""Arial"">!</FONT></B>"

                        tags("hinweis") = vorlageText
                        ' Stage 3 has the same recipients as stage 4 except the catalog
                        ' administrator.
                        Receiver = BEARBEITER_EMAIL & ";" & VERANTWORTLICHER_EMAIL & ";" & DIENSTSTELLE_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If
                ElseIf TODAY_X8 >= _14_days_before Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_2") = False Then
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_2"
                        ' The stage 2 text embeds the formatted due date; only the remaining
                        ' assignees receive it.
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">ERINNERUNG</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">-</FONT></B><FONT SIZE=2 FACE=""Arial""></FONT><B> <FONT SIZE=2 FACE=""Arial"">Wir dürfen Sie auf die am "
                        vorlageText &= FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy")
                        vorlageText &= " fällige Quittierung der Rechtsvorschrift im FM-System aufmerksam machen</FONT></B>"

                        tags("hinweis") = vorlageText
                        Receiver = BEARBEITER_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If
                ElseIf TODAY_X8 >= Erinnerung Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_1") = False Then
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_1"
                        ' Stage 1 goes to the same recipient as stage 2 with milder wording.
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">HINWEIS</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">-</FONT></B><FONT SIZE=2 FACE=""Arial""></FONT><B> <FONT SIZE=2 FACE=""Arial"">Wir dürfen Sie auf die am "
                        vorlageText &= FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy")
                        vorlageText &= " fällige Quitterung der Rechtsvorschrift im FM-System erinnern</FONT></B>"
                        tags("hinweis") = vorlageText
                        Receiver = BEARBEITER_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If
                End If

                Logger.Info("Item: " & row("AutoID"))
                Logger.Info("SendEmail: " + CStr(SendMail))
                ' No mail is created when no stage was reached or when the reached stage's key
                ' already exists. The call combines the row's Termin, the tags including hinweis,
                ' the workflow's own event id, the stage key, and the AutoSend value for the
                ' workflow's Bereich and SubBereich.
                If SendMail Then
                    PMEMail.CreateEmail(ds,
                                    Receiver,
                                    String.Empty,
                                    String.Empty,
                                    MailFrom,
                                    SMTPServer,
                                    SMTPPort,
                                    SMTPUser,
                                    SMTPPass,
                                    Nothing,
                                    termin,
                                    tags,
                                    wfi.EventId,
                                    EventID,
                                    TORTERIO.PM.Runtime.ClientInterface.PMClient.AutoSend(ds, wfi.Bereich, wfi.SubBereich),
                                    "RKV-View Prozessmanagement (Umweltmanagement Rechtsregister)",
                                    "Template\UWMRR_vorlage.htm",
                                    String.Empty)
                End If
            Next

        End If
        ' Returns Closed regardless of how many mails were created. An exception inside the loop
        ' ends Execute before this line, and later rows are not processed.
        Return ActivityExecutionStatus.Closed
    End Function

End Class

''' <summary>
''' Variant activity with a shorter schedule: two stages, PNR lists resolved inside the query, and
''' recipients limited to assignees and responsible persons.
''' </summary>
<Serializable()> _
Public Class SendUmweltRRMails_LORVEMEX
    Inherits System.Workflow.ComponentModel.Activity

    Const UmwRR As String = "UwmRR"
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim termin As TORTERIO.BLL.PM.Parameters.Termin = Nothing
        Dim tags As Collections.Specialized.NameValueCollection = Nothing

        Dim ws As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' Unlike the first class, this one writes no log entry at start or per item.
        Dim Logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(UwmClosed))

        If ws IsNot Nothing Then

            Dim wfi As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wfi IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                termin = WorkflowHelper.GetParamFromWorkflow(wfi)
                tags = WorkflowHelper.GetTagDataFromWorkflow(wfi)
            End If

            Dim ds As TORTERIODataSource = ws.GetOrCreateDatasource("FM")

            ' dbo.ResolvePNRs resolves both lists in the database with ';' as separator and
            ' returns them as verPNR and bearPNR, replacing the per-row ResolvePnrs calls of the
            ' first class.
            Dim Sql = "select items.*, def.RelevanteVerpflichtung as relver, cat.LiegID as CAT_LiegID" & vbNewLine
            Sql += ",dbo.ResolvePNRs(items.Verantwortung,';') as verPNR" & vbNewLine
            Sql += " ,dbo.ResolvePNRs(items.Bearbeiter,';') as bearPNR" & vbNewLine
            Sql += "From T_UMW_ITEMS As items" & vbNewLine
            Sql += "inner Join T_UMW_DEFINITIONEN As cat On items.CatalogID = cat.AutoID" & vbNewLine
            Sql += "inner Join T_UMW_ITEMS As def On items.ItemIDRef = def.AutoID --And items.CatalogIDRef = def.CatalogID" & vbNewLine
            Sql += "Where items.BerID = 230 And def.BerID = 130 And isnull(items.Quittiert, 0) = 0 And isnull(items.termin,'')<>'' and isnull(items.erinnerung,'')<>''" & vbNewLine
            Sql += "and isnull(items.Status,'') <> 'del' and isnull(cat.Status,'') <> 'del'" & vbNewLine
            ' Filters by the year part of Termin, keeping items due in 2020 or later; Erinnerung
            ' plays no part in this filter.
            Sql += "and (year(items.Termin)>='2020')" & vbNewLine
            Sql += "order by items.Erinnerung desc" & vbNewLine

            Dim row As DataRow
            Dim tbl = ds.RunQuery(Sql)
            For Each row In tbl.Rows

                If FMCommon.UwmRRItemActive(ds, row("AutoID")) = False OrElse FMCommon.UwmRRItemFreigegeben(ds, row("AutoID")) = False Then
                    tags("ItemState") = "Inactive"
                    Continue For
                End If
                ' The resolved lists are read straight from the query columns.
                Dim pnr_bearbeiter As String = row("bearPNR")
                Dim pnr_verantwortung As String = row("verPNR")

                ' The acknowledged list is used unresolved here, so an entry is excluded only
                ' where it exactly equals a value that SQL resolved.
                Dim bearbeiter_quit = FMCommon.GetBearbeiterQuittiert(ds, row("AutoID"))

                Dim bearbeiterText As String = ""
                Dim verantwortlicherText As String = ""
                For Each pnr In pnr_bearbeiter.Split(";")
                    If pnr <> String.Empty Then
                        If bearbeiter_quit.Contains(pnr) = False Then
                            bearbeiterText += pnr & ";"
                        End If
                    End If
                Next
                For Each pnr In pnr_verantwortung.Split(";")
                    If pnr <> String.Empty Then
                        If bearbeiter_quit.Contains(pnr) = False Then
                            verantwortlicherText += pnr & ";"
                        End If
                    End If
                Next
                ' Both lists are trimmed, so neither lookup receives a trailing separator.
                bearbeiterText = bearbeiterText.TrimEnd(";")
                verantwortlicherText = verantwortlicherText.TrimEnd(";")
                Dim BEARBEITER_EMAIL = FMCommon.GetEmailFromPNR(ds, bearbeiterText)
                Dim VERANTWORTLICHER_EMAIL = FMCommon.GetEmailFromPNR(ds, verantwortlicherText)
                Dim catalogId As Integer = FMCommon.GetUmwCatalogID(ds, row("AutoID"))
                tags("umsetzung") = FMCommon.GetUmwUmsetzung(ds, row("AutoID"))


                Dim TODAY_X8 As String = FMCommon.ToX8Date(Now)
                Dim Erinnerung = row("Erinnerung")
                Dim _14_days_before As String = FMCommon.ToX8Date(FMCommon.FromX8Date(row("Termin")).AddDays(-14))
                Dim TerminWert = row("Termin")
                ' The overdue threshold here is 14 days after Termin; for a Termin of 1 March it
                ' is 15 March.
                Dim _5_days_later As String = FMCommon.ToX8Date(FMCommon.FromX8Date(row("Termin")).AddDays(+14))


                termin = New TORTERIO.BLL.PM.Parameters.Termin(String.Empty, "Umweltmanagement Erinnerung", "UmweltmanagementRechtsregister", "UwmErinnerung", row("AutoID"), row("CAT_LiegID").ToString() + "-C" + row("CatalogID").ToString() + "-COG" + row("CatalogOID").ToString() + "-CUG" + row("CatalogUID").ToString() + "-ID" + row("ItemIDRef").ToString(), row("Erinnerung").ToString() & "000000")
                termin.ErledigungsDT = row("Termin").ToString() & "000000"
                tags("bereich") = "UmweltmanagementRechtsregister"
                tags("beschreibung") = row("relver").ToString
                tags("name") = ""
                tags("erledigungsdt") = FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy")


                Dim SendMail As Boolean = False
                Dim Receiver As String = ""
                Dim EventID As String = ""
                Dim SMTPServer = WorkflowHelper.GetAppSetting("SMTPServer")
                Dim SMTPPort = WorkflowHelper.GetAppSetting("SMTPPort")
                Dim SMTPUser = WorkflowHelper.GetAppSetting("SMTPUser")
                Dim SMTPPass = WorkflowHelper.GetAppSetting("SMTPPass")
                Dim MailFrom = WorkflowHelper.GetAppSetting("MailFrom")
                ' Only two stages are used. Between Erinnerung and the threshold only stage 1
                ' applies, and once the threshold is reached stage 4 applies even if stage 1 was
                ' never sent.
                If TODAY_X8 >= _5_days_later Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_4") = False Then
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_4"
                        ' The stage 4 text embeds the due date and goes to assignees and
                        ' responsible persons, with separators turned into commas.
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">ACHTUNG</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">In RKV-View, Tool Rechtsregister ist das Fälligkeitsdatum (" + FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy") + ") einer Verpflichtung bereits überschritten!</FONT></B>"

                        tags("hinweis") = vorlageText
                        Receiver = BEARBEITER_EMAIL & ";" & VERANTWORTLICHER_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If
                ElseIf TODAY_X8 >= Erinnerung Then
                    'Muss der günstigerer Platz sein um die E-Mail zu prüfen und zu senden----------------------------------------
                    If PMEMail.EmailExists(ds, row("AutoID") & "_" & UmwRR & "_1") = False Then
                        SendMail = True
                        EventID = row("AutoID") & "_" & UmwRR & "_1"
                        Dim vorlageText As String = "<B><FONT SIZE=2 FACE=""Arial"">HINWEIS</FONT></B></U><B> <FONT SIZE=2 FACE=""Arial"">-</FONT></B><FONT SIZE=2 FACE=""Arial""></FONT><B> <FONT SIZE=2 FACE=""Arial"">Wir dürfen Sie auf die am "
                        vorlageText &= FMCommon.FromX14Date(termin.ErledigungsDT).ToString("dd.MM.yyyy")
                        vorlageText &= " fällige Quitterung der Rechtsvorschrift in RKV-View erinnern.</FONT></B>"

                        tags("hinweis") = vorlageText
                        Receiver = BEARBEITER_EMAIL
                        Receiver = Receiver.Replace(";", ",")
                        '----------------------------------------------------------------------------------------------------------------
                    End If
                End If

                ' Same mail creation as in the first class, using the same template and subject.
                If SendMail Then

                    PMEMail.CreateEmail(ds,
                                    Receiver,
                                    String.Empty,
                                    String.Empty,
                                    MailFrom,
                                    SMTPServer,
                                    SMTPPort,
                                    SMTPUser,
                                    SMTPPass,
                                    Nothing,
                                    termin,
                                    tags,
                                    wfi.EventId,
                                    EventID,
                                    TORTERIO.PM.Runtime.ClientInterface.PMClient.AutoSend(ds, wfi.Bereich, wfi.SubBereich),
                                    "RKV-View Prozessmanagement (Umweltmanagement Rechtsregister)",
                                    "Template\UWMRR_vorlage.htm",
                                    String.Empty)
                End If
            Next

        End If
        ' Returns Closed whatever was sent, so the workflow moves on after a single pass.
        Return ActivityExecutionStatus.Closed

    End Function
    Private Sub InitializeComponent()
        Me.Name = "SendUmweltRRMails_LORVEMEX"
    End Sub

End Class
