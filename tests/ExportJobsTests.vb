' Data, report and file export jobs, each run through the runtime stand-in on
' tests/data/export/jobs (plain rows) or export/typed (an inline schema for dates, numbers, binary).
Imports System.IO
Imports System.Text

Public Class ExportJobsTests

    ''' <summary>
    ''' Returns an empty folder under the export/jobs data path. It deletes any earlier folder
    ''' recursively, so files left by a previous run can't satisfy the file asserts.
    ''' </summary>
    Private Shared Function Fresh(folder As String) As String
        Dim dir = Path.Combine(TestHost.DataPath("export/jobs"), folder)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Sets the event fields that jobs need when they queue mail or raise events. It returns the
    ''' same root, so a setup lambda can be just this call.
    ''' </summary>
    Private Shared Function WithEvent(root As BaseSequentialWorkflowActivity) As BaseSequentialWorkflowActivity
        root.EventId = "E3" : root.EventSenderId = "S3" : root.Bereich = "System" : root.SubBereich = "Backup"
        Return root
    End Function

    <Fact>
    Public Sub ExecuteProcedureQueryPutsFirstRowIntoTagData()
        ' ExecuteProcedureQuery = True makes the job read a result. The asserts show that the
        ' first row's columns land in TagData by name, and that a column without a value ("Frist")
        ' is stored as an empty string.
        Dim root = TestHost.Run(New ExecuteProcedure() With {.ProcedureName = "spGetAuftragStatus", .Param1Name = "@auftrag", .Param1Value = 17, .ExecuteProcedureQuery = True}, "export/jobs")
        Assert.Contains("SQL: EXEC spGetAuftragStatus | @auftrag=17", TestHost.Statements())
        Assert.Equal("offen", root.TagData("Status"))
        Assert.Equal("", root.TagData("Frist"))
    End Sub

    <Fact>
    Public Sub ExecuteProcedureSendsOnlyNamedParametersAndWritesBinaryResult()
        ' Param1 is left unset, so only Param2 and Param3 are sent. Param3 has a name but no value
        ' and goes out as NULL. Without ExecuteProcedureQuery nothing is read back, so TagData
        ' stays empty.
        Dim root = TestHost.Run(New ExecuteProcedure() With {.ProcedureName = "spArchiv", .Param2Name = "@tage", .Param2Value = 30, .Param3Name = "@leer"}, "export/jobs")
        Assert.Contains("SQL: EXEC spArchiv | @tage=30, @leer=NULL", TestHost.Statements())
        Assert.Equal(0, root.TagData.Count)
        Dim file = Path.Combine(TestHost.DataPath("export/typed"), "plan.pdf")
        ' Writing "alt" first means the read below can only pass if the job overwrote the file.
        IO.File.WriteAllText(file, "alt")
        ' With WriteBinaryResultToDisk, the binary column of the typed data's result is written to
        ' WriteBinaryResultToDiskFullPath.
        TestHost.Run(New ExecuteProcedure() With {.ProcedureName = "dbo.spGetDokument", .ExecuteProcedureQuery = True, .WriteBinaryResultToDisk = True, .WriteBinaryResultToDiskFullPath = file}, "export/typed")
        Assert.Equal("%PDF-1.4 Plan", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub InvalidWFCountsAndListsInvalidWorkflows()
        Dim job As New InvalidWF()
        Dim root = TestHost.Run(job, "export/jobs")
        ' The subject carries the number of invalid workflows, and TagData("text") holds each ID
        ' followed by <br>.
        Assert.Equal("RKV-View Prozessmanagement (2 fehlerhafte Workflows)", job.Betreff)
        Assert.Equal("4711<br>4712<br>", root.TagData("text"))
    End Sub

    <Fact>
    Public Sub CheckDBBackupQueuesMailOnOldBackupsAndLowDisks()
        ' WithEvent supplies the event row the job looks up; without it nothing is queued, as the
        ' second run shows.
        TestHost.Run(New CheckDBBackup() With {.EMailTo = "dba@example.org"}, "export/jobs", Sub(r) WithEvent(r))
        Dim statements = TestHost.Statements()
        ' The mail row goes to T_PM_EMAIL with the job's EMailTo as recipient and autosend set.
        Assert.Contains(statements, Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL (") AndAlso s.Contains("@to=dba@example.org") AndAlso s.Contains("@autosend=True"))
        ' Single: the whole mail text is one parameter row. Database names stand on their own
        ' CRLF-bounded lines, so whole-line matching keeps "fm" apart from names that merely
        ' contain it.
        Dim text = statements.Single(Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL_PARAM"))
        Assert.Contains(vbCrLf & "archiv" & vbCrLf, text)
        Assert.Contains(vbCrLf & "neu" & vbCrLf, text)
        Assert.DoesNotContain(vbCrLf & "fm" & vbCrLf, text)
        ' tempdb is never backed up and is rebuilt at every start: not reported.
        Assert.DoesNotContain("tempdb", text)
        ' Two database files on D:\ list the drive once (DISTINCT).
        Assert.Equal(text.IndexOf("Laufwerk D:\ 950 MB" & vbCrLf), text.LastIndexOf("Laufwerk D:\"))
        ' Guards the equality above: if the drive line were missing, IndexOf and LastIndexOf would
        ' both return -1 and the equality would pass anyway.
        Assert.Contains("Laufwerk D:\ 950 MB" & vbCrLf, text)
        Assert.DoesNotContain("E:\", text)
        ' Without an event row for the workflow nothing is queued.
        TestHost.Run(New CheckDBBackup() With {.EMailTo = "dba@example.org"}, "export/jobs", Sub(r) r.EventId = "E9")
        ' Statements() holds only the second run's statements, so this finds no insert into
        ' T_PM_EMAIL.
        Assert.DoesNotContain(TestHost.Statements(), Function(s) s.Contains("T_PM_EMAIL ("))
    End Sub

    <Fact>
    Public Sub CsvToTableCreatesMissingTableAndInsertsRows()
        ' The TextQualifier is one double-quote character. A quoted field such as "Wasser; Keller"
        ' therefore keeps its delimiter inside one value.
        TestHost.Run(New CsvToTable() With {.FileName = "zaehler.csv", .Delimiter = ";", .TableName = "T_IMPORT_ZAEHLER", .TextQualifier = """"}, "export/jobs")
        Dim statements = TestHost.Statements()
        ' T_IMPORT_ZAEHLER is absent from the data, so it is created from the header with every
        ' column as nvarchar(max) NULL.
        Assert.Contains("SQL: CREATE TABLE T_IMPORT_ZAEHLER( [Nummer] [nvarchar](max) NULL, [Bezeichnung] [nvarchar](max) NULL, [Stand] [nvarchar](max) NULL)", statements)
        ' Each row's values go in as @param0..@paramN in header order. "1234,5" stays text, with
        ' no number parsing.
        Assert.Contains("SQL: INSERT INTO T_IMPORT_ZAEHLER (Nummer, Bezeichnung, Stand) VALUES (@param0, @param1, @param2) | @param0=Z-01, @param1=Wasser; Keller, @param2=1234,5", statements)
        Assert.Contains(statements, Function(s) s.Contains("@param1=Wärme Halle"))
        ' All inserts run in one transaction, committed as the last statement.
        Assert.Equal("SQL: COMMIT TRANSACTION", statements.Last())
    End Sub

    <Fact>
    Public Sub CsvToTableEmptiesExistingTableAndRollsBackShortRows()
        ' T_FM_ZAEHLER exists, so its rows are deleted and no CREATE TABLE is sent. No
        ' TextQualifier is set here.
        TestHost.Run(New CsvToTable() With {.FileName = "zaehler.csv", .Delimiter = ";", .TableName = "T_FM_ZAEHLER"}, "export/jobs")
        Assert.Contains("SQL: delete from T_FM_ZAEHLER", TestHost.Statements())
        Assert.DoesNotContain(TestHost.Statements(), Function(s) s.Contains("CREATE TABLE"))
        ' kurz.csv has rows with fewer fields than the header; the run throws.
        Assert.ThrowsAny(Of Exception)(Sub() TestHost.Run(New CsvToTable() With {.FileName = "kurz.csv", .Delimiter = ";", .TableName = "T_FM_ZAEHLER"}, "export/jobs"))
        ' After the failure the transaction ends in ROLLBACK instead of COMMIT.
        Assert.Equal("SQL: ROLLBACK TRANSACTION", TestHost.Statements().Last())
    End Sub

    <Fact>
    Public Sub DataExportWritesCsvFileAndQueuesMailWithAttachment()
        Dim dir = Fresh("export")
        Dim job As New DataExport() With {.SQL_Statement = "SELECT * FROM V_EXPORT_FLAECHEN", .Save_Filepfad = dir, .Save_FileName = "flaechen",
                                          .Send_EMail = True, .Email_SendTo = "fm@example.org", .Email_SendCC = "", .Email_SendBCC = "", .ShowTableInMail = True}
        TestHost.Run(job, "export/jobs", Sub(r) WithEvent(r))
        ' The file is read as ISO-8859-1 so "Büro" compares. Plain fields stay unquoted, while a
        ' field containing a quote is wrapped and each inner quote doubled: Büro "Nord" becomes
        ' "Büro ""Nord""". Raum keeps its text form "0.01".
        Assert.Equal({"Gebaeude;Raum;Flaeche;Mandant", "Halle 1;0.01;120,5;A", """Büro """"Nord"""""";1.02;18;B"},
                     IO.File.ReadAllLines(Path.Combine(dir, "flaechen.csv"), Encoding.GetEncoding("ISO-8859-1")))
        Dim statements = TestHost.Statements()
        ' No subject is set on the job, so the mail carries "Email Datenexport".
        Assert.Contains(statements, Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL (") AndAlso s.Contains("@to=fm@example.org") AndAlso s.Contains("@subject=Email Datenexport"))
        ' ShowTableInMail adds an HTML table as the "table" parameter, with header cells from the
        ' column names and quotes encoded as &quot;.
        Assert.Contains(statements, Function(s) s.Contains("@name=table, @value=<table><tr><th>Gebaeude</th>") AndAlso s.Contains("&quot;Nord&quot;</td>"))
        ' The attachment name is Save_FileName, an underscore, then a suffix the asserts don't
        ' check, and the .csv extension.
        Assert.Contains(statements, Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL_ATTACHMENT") AndAlso s.Contains("@filename=flaechen_") AndAlso s.Contains(".csv"))
        Assert.Contains("Speichern der CSV Datei war erfolgreich", job.MailText)
    End Sub

    <Fact>
    Public Sub DataExportQuoteAllWithTabDelimiterQuotesEveryField()
        Dim dir = Fresh("quoted")
        ' The delimiter is the literal text "vbTab", which the job turns into a tab character.
        TestHost.Run(New DataExport() With {.SQL_Statement = "SELECT * FROM V_EXPORT_FLAECHEN", .Save_Filepfad = dir, .Save_FileName = "q",
                                            .CsvExport_Delimiter = "vbTab", .CsvExport_QuoteAll = True}, "export/jobs")
        ' Index 1 is the first data row after the header. QuoteAll wraps every field, numbers
        ' included.
        Assert.Equal("""Halle 1""" & vbTab & """0.01""" & vbTab & """120,5""" & vbTab & """A""", IO.File.ReadAllLines(Path.Combine(dir, "q.csv"))(1))
    End Sub

    <Fact>
    Public Sub DataExportTxtMailsTheTabSeparatedExportAsTxt()
        Dim dir = Fresh("txt")
        ' With the txt format the export is tab-separated and mailed with a .txt name.
        TestHost.Run(New DataExport() With {.SQL_Statement = "SELECT * FROM V_EXPORT_FLAECHEN", .Save_Filepfad = dir, .Save_FileName = "t", .Save_FileFormat = EnumSaveFormat.txt,
                                            .Send_EMail = True, .Email_SendTo = "fm@example.org", .Email_SendCC = "", .Email_SendBCC = ""}, "export/jobs", Sub(r) WithEvent(r))
        ' The comma after ".txt" is the parameter separator, so the extension ends the filename
        ' value.
        Assert.Contains(TestHost.Statements(), Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL_ATTACHMENT") AndAlso s.Contains("@filename=t_") AndAlso s.Contains(".txt,"))
    End Sub

    <Fact>
    Public Sub DataExportFilterProcedureSplitsResultIntoMailAndXmlFile()
        Dim dir = Fresh("out")
        ' SQL_Statement is empty and no folder, file name or recipient is set on the job. The
        ' asserts expect the rows from spExportFlaechen and the split, path and recipient from
        ' spExportMandanten's data.
        Dim job As New DataExport() With {.SQL_Statement = "", .Name_StoredProcedures = "spExportFlaechen", .Name_StoredProcedureFilter = "spExportMandanten",
                                          .Save_FileFormat = EnumSaveFormat.xml, .Email_SendCC = "", .Email_SendBCC = ""}
        TestHost.Run(job, "export/jobs", Sub(r) WithEvent(r))
        Assert.Contains(TestHost.Statements(), Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EMAIL (") AndAlso s.Contains("@to=a@example.org"))
        ' The XML holds one Row element per record, with one child per column; mandant_b gets a
        ' single row.
        Dim rows = XElement.Load(Path.Combine(dir, "mandant_b.xml")).Elements("Row").ToList()
        Assert.Equal("Halle 2", rows.Single().Element("Gebaeude").Value)
    End Sub

    <Fact>
    Public Sub MGDReportListsPoolsWithFewerThanFiveFreeNumbers()
        Dim job As New MGDReportFreeTUEVNumbers()
        TestHost.Run(job, "export/jobs")
        ' Only pools with fewer than five free numbers appear (3 and 0). Each is written as name,
        ' three tabs, count and CRLF, all inside <pre>.
        Assert.Equal("<pre>Aufzüge Werk Nord" & vbTab & vbTab & vbTab & "3" & vbCrLf & "Krane Halle 2" & vbTab & vbTab & vbTab & "0" & vbCrLf & "</pre>", job.Text)
    End Sub

    <Fact>
    Public Sub PMSummaryBuildsProcessAndMailTables()
        Dim root = TestHost.Run(New PMSummary(), "export/typed")
        ' Active processes (StatusNum < 40) of the map's Bereich and SubBereich patterns, and the Bereich's mails of the last 7 days.
        Assert.Contains("<td>Wartung</td>" & vbNewLine & "<td>2</td>" & vbNewLine & "<td>2</td>", root.TagData("table"))
        Assert.Contains("<td>Ticket</td>" & vbNewLine & "<td>1</td>" & vbNewLine & "<td>1</td>", root.TagData("table"))
        Assert.Contains("<td>ATV_MailToCompany</td>" & vbNewLine & "<td>1</td>" & vbNewLine & "<td>1</td>", root.TagData("table"))
        ' table2 lists other workflows with their state; mail sending shows its count of active
        ' entries.
        Assert.Contains("<td>Mail versand</td>" & vbNewLine & "<td>2 aktive</td>", root.TagData("table2"))
        Assert.Contains("<td>Bericht über ungültige Workflows</td>" & vbNewLine & "<td>aktiv</td>", root.TagData("table2"))
        ' Mails are filtered by Bereich with a LIKE pattern: the Bereich followed by %.
        Assert.Contains(TestHost.Statements(), Function(s) s.Contains("from T_PM_EMAIL") AndAlso s.Contains("@bereich=Wartung%"))
    End Sub

    <Fact>
    Public Sub GetDeferredChangetrackingCopiesTheAuditRowsThenDeletesTheDeferredRows()
        TestHost.Run(New GetDeferredChangetracking(), "export/typed", Sub(r) WithEvent(r))
        Dim statements = TestHost.Statements()
        ' AuditID 10..12: one update, three inserted and two deleted values, by SqlBulkCopy
        ' into T_FM_CHANGETRACKING; the deferred rows are then deleted, so one pass does.
        Dim audit = TestHost.Statements("SQL: INSERT INTO T_FM_CHANGETRACKING ")
        Assert.Equal(8, audit.Count)
        Assert.Contains(audit, Function(s) s.Contains("@Type=U, @TableName=T_FM_RAUM, @PrimaryKeyField=ID, @PrimaryKeyValue=5, @FieldName=[Name], @OldValue=Büro, @NewValue=Büro neu, @UpdateDate=01/10/2025 09:00:00"))
        ' The delete is bounded by the lowest and highest copied AuditID (10 and 12), so rows
        ' outside that range are left.
        Assert.Contains("SQL: DELETE From T_FM_CHANGETRACKING_DEFERRED WHERE AuditID >= 10 AND AuditID <= 12", statements)
        ' The count is read twice: once before the pass, and once after it, which finds nothing
        ' left.
        Assert.Equal(2, statements.Where(Function(s) s = "SQL: select count(*) from T_FM_CHANGETRACKING_DEFERRED").Count)
        ' A successful pass raises no event.
        Assert.DoesNotContain(statements, Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EVENT"))
    End Sub

    <Fact>
    Public Sub BrandschutzRundgangmangelExportWritesOneXmlPerDeficiency()
        Dim dir = Fresh("bs")
        TestHost.Run(New BrandschutzRundgangmangelExport() With {.ExportPath = dir}, "export/jobs")
        ' The files are sorted by name so that files(0) is the one for deficiency 41.
        Dim files = Directory.GetFiles(dir).OrderBy(Function(f) f).ToList()
        Assert.Equal(2, files.Count)
        ' Each file name ends in the deficiency ID.
        Assert.EndsWith("_41.xml", files(0))
        Dim x = XElement.Load(files(0))
        Assert.Equal("1010 Wien, Ring 5", x.Element("MassnahmeOrt").Value)
        ' Solltermin is written as yyyy-MM-dd.
        Assert.Equal("2025-03-01", x.Element("Solltermin").Value)
        ' Each exported deficiency is recorded in T_Brandschutzbuch_RundgangExport by its ID.
        Assert.Contains("SQL: insert into T_Brandschutzbuch_RundgangExport (RundgangmangelID) values (@id) | @id=42", TestHost.Statements())
        ' A missing folder reads nothing.
        TestHost.Run(New BrandschutzRundgangmangelExport() With {.ExportPath = Path.Combine(dir, "fehlt")}, "export/jobs")
        ' With the folder missing, the job sends no statement at all.
        Assert.Empty(TestHost.Statements())
    End Sub

    <Fact>
    Public Sub MassnahmenExportWritesOneXmlPerMeasureOrRaisesErrorEvent()
        Dim dir = Fresh("mn")
        TestHost.Run(New MassnahmenExport() With {.ExportPath = dir, .RG_ID = "9"}, "export/jobs")
        ' RG_ID is passed as @rgid to the selecting procedure.
        Assert.Contains("SQL: EXEC [dbo].[spSelectMassnahmeForRG] | @rgid=9", TestHost.Statements())
        Dim x = XElement.Load(Directory.GetFiles(dir).Single(Function(f) f.EndsWith("_501.xml")))
        Assert.Equal("2025-05-20", x.Element("Solltermin").Value)
        Assert.Equal("Schließer tauschen", x.Element("Massnahmenvorschlag").Value)
        TestHost.Run(New MassnahmenExport() With {.ExportPath = Path.Combine(dir, "fehlt"), .RG_ID = "9"}, "export/jobs", Sub(r) WithEvent(r))
        ' A missing export folder raises an error event carrying WithEvent's sender ID S3.
        Assert.Contains(TestHost.Statements(), Function(s) s.StartsWith("SQL: INSERT INTO T_PM_EVENT") AndAlso s.Contains("@senderid=S3"))
    End Sub

    <Fact>
    Public Sub ExportTSWritesOneDoorSignPerRoomAndClearsTheFolder()
        Dim dir = Fresh("ts")
        ' A stale file shows that the folder is emptied before writing.
        IO.File.WriteAllText(Path.Combine(dir, "alt.html"), "")
        TestHost.Run(New ExportTS() With {.ExportFolder = dir, .TemplateFile = "tuerschild.html"}, "export/jobs")
        ' One file per room, named R-<room number>.html; alt.html is gone.
        Assert.Equal({"R-0.01.html", "R-0.02.html"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' The template is filled with room number, room name, department and one <p> per occupant.
        Assert.Equal("<html><body><h1>0.01</h1><h2>Büro</h2><h3>Technik</h3><p>Anna Berg</p><p>Carl Dorn</p></body></html>",
                     IO.File.ReadAllText(Path.Combine(dir, "R-0.01.html")).Trim())
        ' A room without occupants (left join): no department, one empty name.
        Assert.Equal("<html><body><h1>0.02</h1><h2>Lager</h2><h3></h3><p></p></body></html>", IO.File.ReadAllText(Path.Combine(dir, "R-0.02.html")).Trim())
    End Sub
End Class
