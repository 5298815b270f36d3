' Master data imports, run through the runtime stand-in on tests/data/master-data. The FTP,
' SFTP, HTTP and LDAP jobs reach the servers of .ci/setup.d/master-data.sh on 127.0.0.1 (started here
' when their ports are closed).
Imports System.IO
Imports System.Net.Sockets

Public Class MasterDataImportTests

    ''' <summary>
    ''' Probes each of the four local ports with a TCP connect, where a refused connection raises
    ''' SocketException and counts as closed. Any stops at the first closed port. If one is closed,
    ''' the setup script runs once from the repository root, and the test fails at once unless the
    ''' script exits with 0. Exceptions other than SocketException are not caught and fail the test.
    ''' </summary>
    Private Shared Sub EnsureServers()
        Dim closed = {3389, 2121, 2222, 8413}.Any(Function(port)
                                                      Try
                                                          ' The client is disposed as soon as the connect
                                                          ' succeeds; only whether the connection can be
                                                          ' opened matters.
                                                          Using c As New TcpClient("127.0.0.1", port)
                                                              Return False
                                                          End Using
                                                      Catch ex As SocketException
                                                          Return True
                                                      End Try
                                                  End Function)
        If Not closed Then Return
        ' Four directories above the test binaries is taken as the working directory in which the
        ' relative script path resolves.
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        ' UseShellExecute False starts bash directly, and WaitForExit blocks until the script ends
        ' before its exit code is read.
        Using p = Process.Start(New ProcessStartInfo("bash", ".ci/setup.d/master-data.sh") With {.WorkingDirectory = root, .UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>
    ''' Adds the activities to one new root in argument order, so they run as one sequence against
    ''' one data folder under master-data/. The statements read afterwards cover all of them.
    ''' </summary>
    Private Shared Function RunAll(folder As String, ParamArray activities As Activity()) As BaseSequentialWorkflowActivity
        Dim root As New BaseSequentialWorkflowActivity()
        For Each a In activities
            root.Activities.Add(a)
        Next
        Return TestHost.Run(root, "master-data/" & folder)
    End Function

    Private Shared Function NewFolder() As String
        ' Each call yields a new, empty directory under the system temp path, named by a GUID
        ' without hyphens. Nothing in these tests deletes it.
        Dim dir = Path.Combine(Path.GetTempPath(), "master-data-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub LDAPImportWritesEntriesIntoOneTableOrOneTablePerOU()
        EnsureServers()
        ' The first job reads one OU into the single table LDAP_Personen and keeps only entries of
        ' object class inetOrgPerson.
        Dim one As New LDAPImport() With {.LDAPServer = "127.0.0.1", .LDAPPort = 3389, .UseSSL = False, .UseServiceAccount = False,
            .Username = "cn=admin,dc=example,dc=org", .Password = "secret", .TableName = "LDAP_Personen", .ItemsDN = "ou=Wien,dc=example,dc=org", .ItemClassFilter = "inetOrgPerson"}
        ' The second job starts at the domain root and names three OUs separated by ";". Each OU
        ' gets a table named LDAP_ plus its OU name. The expected LDAP_Graz for "Graz Sued" shows
        ' ReplaceOuForTable removing "Sued" from the table name.
        Dim perOu As New LDAPImport() With {.LDAPServer = "127.0.0.1", .LDAPPort = 3389, .UseSSL = False, .UseServiceAccount = False,
            .Username = "cn=admin,dc=example,dc=org", .Password = "secret", .TableName = "LDAP", .ItemsDN = "dc=example,dc=org", .ItemOUs = "Wien;Graz Sued;Linz-Nord", .ReplaceOuForTable = "Sued"}
        RunAll("servers", one, perOu)
        Dim sql = TestHost.Statements()
        ' Two inserts land in each of LDAP_Personen and LDAP_Wien, since both jobs read the Wien
        ' OU.
        Assert.Equal(2, sql.Where(Function(s) s.StartsWith("SQL: INSERT INTO [LDAP_Personen] ")).Count())
        Assert.Equal(2, sql.Where(Function(s) s.StartsWith("SQL: INSERT INTO [LDAP_Wien] ")).Count())
        ' The data file's LDAPConfig rule stores each entry's surname (sn) Base64-encoded.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO [LDAP_Personen] ") AndAlso s.Contains("=cn=Anna Huber,ou=Wien,dc=example,dc=org") AndAlso s.Contains("=4711;4712") AndAlso s.Contains("=SHViZXI=,"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO [LDAP_Personen] ") AndAlso s.Contains("=cn=Karl Berger,ou=Wien,dc=example,dc=org") AndAlso s.Contains("=QmVyZ2Vy,"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: CREATE TABLE [LDAP_Graz] "))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO [LDAP_Graz] ") AndAlso s.Contains("=eva.lang@example.org"))
        ' An OU name with a hyphen gives a table name that only stands quoted.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: CREATE TABLE [LDAP_Linz-Nord] "))
        ' Two commits, one per job, so each LDAP import runs in its own transaction.
        Assert.Equal(2, sql.Where(Function(s) s = "SQL: COMMIT TRANSACTION").Count())
    End Sub

    <Fact>
    Public Sub FTPDownloadFilesFetchesByFtpSftpAndUrlAndUnzips()
        EnsureServers()
        ' One temp folder per download job, so the file checks cannot see another job's output.
        Dim a = NewFolder(), b = NewFolder(), c = NewFolder(), d = NewFolder(), e = NewFolder()
        ' Plain FTP with ExtractZipFile and an empty zip password. The check on
        ' a/stammdaten/abteilung.csv shows the archive is unpacked into a subfolder named after
        ' it.
        Dim ftpFile As New FTPDownloadFiles() With {.UsedProtokoll = EnumFTPProtokoll.ftp, .Name_FTPServer = "127.0.0.1:2121", .FTPUser = "ftp13", .FTPPasswort = "ftp13pw",
            .DownloadFilename = "stammdaten.zip", .DestinationPath = a, .ExtractZipFile = True, .ZipFilePasswort = ""}
        ' An empty DownloadFilename together with DownloadDirectory fetches every file of export/.
        ' That is why b must end up holding exactly the two export files.
        Dim ftpDir As New FTPDownloadFiles() With {.UsedProtokoll = EnumFTPProtokoll.ftp, .Name_FTPServer = "127.0.0.1:2121", .FTPUser = "ftp13", .FTPPasswort = "ftp13pw",
            .DownloadFilename = "", .DownloadDirectory = "export/", .DestinationPath = b}
        ' SFTP on port 2222 with WritePreFTP False, taking the file from the folder given in
        ' OrdnerDownload.
        Dim sftp As New FTPDownloadFiles() With {.UsedProtokoll = EnumFTPProtokoll.sftp, .Name_FTPServer = "127.0.0.1", .FTPPort = "2222", .WritePreFTP = False, .FTPUser = "ftp13", .FTPPasswort = "ftp13pw",
            .OrdnerDownload = "export", .DownloadFilename = "personal.csv", .DestinationPath = c}
        ' The default prefix setting and a download directory: the host stays bare, the directory goes to the path.
        Dim sftpDir As New FTPDownloadFiles() With {.UsedProtokoll = EnumFTPProtokoll.sftp, .Name_FTPServer = "127.0.0.1", .FTPPort = "2222", .FTPUser = "ftp13", .FTPPasswort = "ftp13pw",
            .DownloadDirectory = "export", .DownloadFilename = "personal.csv", .DestinationPath = e}
        ' DirektDownload takes the whole URL as DownloadFilename and uses no server, user or
        ' password.
        Dim url As New FTPDownloadFiles() With {.UsedProtokoll = EnumFTPProtokoll.DirektDownload, .DownloadFilename = "http://127.0.0.1:8413/stand.txt", .DestinationPath = d}
        ' The 100 characters are longer than the server's kosten.csv, so the content check below
        ' proves the download replaced the existing file rather than skipping or appending to it.
        File.WriteAllText(Path.Combine(b, "kosten.csv"), New String("x"c, 100))  ' an older, longer copy
        RunAll("servers", ftpFile, ftpDir, sftp, sftpDir, url)
        Assert.Equal("ID;NAME" & vbLf & "K100;Verwaltung" & vbLf, File.ReadAllText(Path.Combine(b, "kosten.csv")))
        Assert.Equal("ID;NAME" & vbLf & "A1;Technik" & vbLf, File.ReadAllText(Path.Combine(a, "stammdaten", "abteilung.csv")))
        ' The file names are sorted, so the check does not depend on the order GetFiles returns.
        Assert.Equal({"kosten.csv", "personal.csv"}, Directory.GetFiles(b).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.StartsWith("PNR;FNAM;VNAM", File.ReadAllText(Path.Combine(c, "personal.csv")))
        ' The download-directory variant must deliver the same file the OrdnerDownload variant
        ' fetched.
        Assert.Equal(File.ReadAllText(Path.Combine(c, "personal.csv")), File.ReadAllText(Path.Combine(e, "personal.csv")))
        Assert.Equal("Stammdaten Stand 2024" & vbLf, File.ReadAllText(Path.Combine(d, "stand.txt")))
        ' Joining the five MailText values lets one check prove that no job reported an error.
        Assert.DoesNotContain("ERROR", ftpFile.MailText & ftpDir.MailText & sftp.MailText & sftpDir.MailText & url.MailText)
    End Sub
    <Fact>
    Public Sub GemdatImportsLoadTheFixedWidthExportsThenBlankSensitiveColumns()
        ' Both importers read the relative folder import inside the gemdat data, each through its
        ' own path property.
        Dim og As New Import_GEMDAT() With {.ImportPfad = "import"}
        Dim nd As New Import_GEMDAT_Evtetor() With {.ImportPfadEvtetor = "import"}
        RunAll("gemdat", og, nd)
        Dim sql = TestHost.Statements()
        ' The whole statement text is compared, spacing included, so any change in how the insert
        ' is built breaks this. The count of two is one insert per importer.
        Assert.Equal(2, sql.Where(Function(s) s = "SQL: insert into   DI_GEMDAT.[DN]( [dn_pnr],[dn_name],[dn_strasse],[dn_svnr]) values ('0102','O_Neill','Ring 7','5678020290')").Count())
        ' Nine column name rows in total across both importers.
        Assert.Equal(9, sql.Where(Function(s) s.StartsWith("SQL: INSERT INTO DI_GEMDAT.TableColNames ")).Count())
        ' Blanking the sensitive DN columns must be the very last statement of the run.
        Assert.Equal("SQL: update [DI_GEMDAT].[DN] set dn_strasse='',dn_tel='',dn_bn_blz='',dn_kto='',dn_svnr='',dn_gem_plz=''", sql.Last())
        Assert.Contains("2 Zeilen in die Tabelle DN importiert", og.MailText)
        ' A file failing the analysis is named in the mail text. The DN import still reports its
        ' two rows, and no ERROR appears, so the failure does not stop the job.
        Assert.Contains("File hat bei der Analyse die Prüfung nicht bestanden import/OG267_KST.txt", og.MailText)
        Assert.Contains("2 Zeilen in die Tabelle DN importiert", nd.MailTextEvtetor)
        Assert.DoesNotContain("ERROR", og.MailText & nd.MailTextEvtetor)
    End Sub
    <Fact>
    Public Sub SchluesselImportReplacesTheLockingSystemFromTheSheet()
        ' SAId 3 and HerstellerId 2 reappear as anlagen_id and hersteller_id in the key rows, and
        ' the system id 3 in every door and cylinder row.
        Dim import As New Schluessel_Import() With {.ExcelPath = "schliessplan.xlsx", .SAId = "3", .HerstellerId = "2", .Mappe = "Schliessplan"}
        RunAll("schluessel", import)
        ' Only statements starting with "SQL: " are kept. Index 1 is the second of them, so
        ' exactly one statement precedes the delete of system 3's keys.
        Dim sql = TestHost.Statements("SQL: ")
        Assert.Equal("SQL: delete from t_schlm_schluessel where anlagen_id=3", sql(1))
        Assert.Contains("SQL: insert into t_schlm_schluessel(schluessel_nr,schl_name,schl_anzahl,anlagen_id,hersteller_id,art) values('S-2','Berger Karl',1,3,2,'')", sql)
        ' The person id is followed by "," in the fragment, so a longer number starting with the
        ' same digits cannot match.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_SCHLM_ZUWEISUNG_PERSONAL ") AndAlso s.Contains("@SCHLUESSEL_NR=S-1, @PERSONAL_ID=0004711,"))
        ' S-2's P0004712 is nobody's pnrextern: the person whose pnr ends in 004712 holds it (not the first person, 0000700).
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_SCHLM_ZUWEISUNG_PERSONAL ") AndAlso s.Contains("@SCHLUESSEL_NR=S-2, @PERSONAL_ID=0004712,"))
        Assert.Equal(3, sql.Where(Function(s) s.StartsWith("SQL: insert into t_schlm_zylinder(")).Count())
        ' Doors: cylinder 1.02 from its own sheet (two), I999301 to every door (three), 1.01 to itself.
        Assert.Equal(6, sql.Where(Function(s) s.StartsWith("SQL: insert into dbo.T_SCHLM_ZUWEISUNG_TUER_SONST")).Count())
        Assert.Contains("SQL: insert into dbo.T_SCHLM_ZUWEISUNG_TUER_SONST(ZYLINDER_NR,TUER_ID,ANLAGEN_ID) values('1.02','502','3')", sql)
        Assert.Contains("SQL: insert into dbo.T_SCHLM_ZUWEISUNG_TUER_SONST(ZYLINDER_NR,TUER_ID,ANLAGEN_ID) values('1.01','503','3')", sql)
        ' Keys per cylinder by SqlBulkCopy, in the import's transaction.
        Assert.Equal({"S-1, @ZYLINDER_NR=1.01", "S-2, @ZYLINDER_NR=1.01", "S-2, @ZYLINDER_NR=1.02", "S-1, @ZYLINDER_NR=I999301", "S-2, @ZYLINDER_NR=I999301"},
                     sql.Where(Function(s) s.StartsWith("SQL: INSERT INTO t_schlm_zuweisung_zylinder ")).Select(Function(s) s.Substring(s.IndexOf("@SCHLUESSEL_NR=") + 15).Replace(", @ANLAGEN_ID=3", "")))
        ' The log must hold no message about a failed key/cylinder save; a failure there would not
        ' show in the statements alone.
        Assert.DoesNotContain(TestHost.Logged(), Function(e) e.RenderedMessage.Contains("Fehler beim Speichern der Zuweisung(Schlüssel/Zylinder)"))
        Assert.Equal("SQL: COMMIT TRANSACTION", sql.Last())
    End Sub
    <Fact>
    Public Sub DataImportLoadsTheCsvFilesThenUpsertsWhatTheProceduresReturn()
        ' The fixture CSVs are copied into a temp folder because the import deletes them and
        ' writes backups next to them, which would consume the shared data.
        Dim dir = NewFolder()
        For Each f In Directory.GetFiles(Path.Combine(TestHost.DataPath("master-data/dataimport"), "import"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        ' Backup and delete-after-import are on, the new cost centre import is used, and object
        ' 1002000102 is named as one whose Detailbelegung is not deleted.
        Dim import As New DataImport() With {.ImportPfad = dir, .Import_CreateBackup = True, .Import_DeleteCSVFileAfterImport = True, .ImportUseNewKostenstellenImport = True,
            .ImportDetailbelegungDontDelete = "'1002000102'"}
        RunAll("dataimport", import)
        Dim sql = TestHost.Statements()
        ' CSV stage: ISO-8859-1 text into DI.CSV_<file>, a dated backup copy, the file deleted.
        Assert.Contains("SQL: INSERT INTO DI.CSV_Import_Abteilungen (NAME, NAME_KURZ, NAME_LANG, RKV_ID) VALUES (@NAME, @NAME_KURZ, @NAME_LANG, @RKV_ID) | @NAME=Gebäude, @NAME_KURZ=GB, @NAME_LANG=Gebäudetechnik, @RKV_ID=100200", sql)
        ' Backup names carry a 15-character prefix before the original name, and Substring(15)
        ' strips it. Only files starting with "pers" are compared.
        Assert.Equal({"persdaten.csv"}, Directory.GetFiles(Path.Combine(dir, "Backup")).Select(Function(f) Path.GetFileName(f).Substring(15)).Where(Function(f) f.StartsWith("pers")).ToArray())
        Assert.False(File.Exists(Path.Combine(dir, "persdaten.csv")))
        ' Procedure stage, in one transaction.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_FMS_PERSON (") AndAlso s.Contains("@PNR=0004711, @DVERNR=1, @IDENT=Huber Anna, Dr., @FNAM=Huber"))
        Assert.Contains("SQL: UPDATE T_KOSTEN SET Name=@Name WHERE id=@w_id | @Name=Verwaltung Nord, @w_id=K100", sql)
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_KOSTEN (") AndAlso s.Contains("@ID=K200"))
        Assert.Contains("SQL: UPDATE T_KOSTEN SET Aktiv=0 WHERE ID=@id | @id=K300", sql)
        ' Departments: Technik is new; Verwaltung and O'Neill Service are on record.
        Assert.Equal(1, sql.Where(Function(s) s.StartsWith("SQL: INSERT INTO T_FM_ABTEILUNG ")).Count())
        ' Rooms: 100200-01-001 is on record (re-stamped), 100200-01-002 is new.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: UPDATE T_FM_BELEGFLAECHE SET CHUID=@CHUID, CHDAT=@CHDAT WHERE ROW_ID=@w_ROW_ID") AndAlso s.EndsWith("@w_ROW_ID=1"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_FM_BELEGFLAECHE ") AndAlso s.Contains("@RKV_ID=100200-01-002,"))
        ' Companies: F-3 is autoid 3 (updated, its persons 00004690/00004691 too); F-4 is new as autoid 6 with two new persons.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: UPDATE t_firmenverwaltung SET Firma=@Firma") AndAlso s.Contains("@w_autoid=3"))
        ' The persons of the updated company are renamed through their pnr and person type 10010.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: update t_fms_person set ident=") AndAlso s.Contains("@identneu=Max Maier,") AndAlso s.Contains("@pnr=00004691, @perstype=10010"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_FIRMENVERWALTUNG_ANSPRECHPARTNER ") AndAlso s.Contains("@Email=eva.berger@kaelte.example,") AndAlso s.EndsWith("@FirmenId=6"))
        ' New company persons point to the company's new autoid 6 through DZWK.
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO t_fms_person (") AndAlso s.Contains("@pnr=00004713, @dvernr=1, @ident=Kältetechnik Berger KG,") AndAlso s.Contains("@DZWK=6,"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO t_fms_person (") AndAlso s.Contains("@pnr=00004714, @dvernr=1, @ident=Eva Berger (Firma: Kältetechnik Berger KG),"))
        Assert.Contains(sql, Function(s) s.StartsWith("SQL: INSERT INTO ATV_POS_Template ") AndAlso s.Contains("@POS_NR_GES=01.02"))
        Assert.Contains("SQL: UPDATE t_objekt SET BEZ=@BEZ WHERE LIEGID=@w_LIEGID AND OBJID=@w_OBJID | @BEZ=Amtshaus Nord, @w_LIEGID=100200, @w_OBJID=01", sql)
        Assert.Contains("SQL: INSERT INTO t_objekt (LIEGID, OBJID, BEZ) VALUES (@LIEGID, @OBJID, @BEZ) | @LIEGID=100200, @OBJID=02, @BEZ=Werkstatt", sql)
        ' Detailbelegung: 0004711 goes to department Hausdienst of its room's object (22, not 21 of another
        ' property); its one DSTNRK/DSTNRZK pair, shared with the two persons of object 1002000102, adds HV
        ' to the filter once. That object is kept with its room, so only 0004702 (no room) is reported.
        Assert.Single(Statements("INSERT INTO T_FM_BELEGPERS (", "@ABT_ID=22, @PNR=0004711,"))
        Assert.Single(Statements("UPDATE T_FM_ABTEILUNG"))
        Assert.Single(Statements("UPDATE T_FM_ABTEILUNG SET FILTER_DSTNRK=", "@FILTER_DSTNRK='HV',", "@w_ID=22"))
        ' Splitting on ERROR gives one more piece than there are occurrences, so Length - 1 counts
        ' them: exactly one error may be reported.
        Assert.Equal(1, import.MailText.Split({"ERROR"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("ERROR: Person ohne Raumzuweisung. - ROW_ID: 2, VERSION_ID: 9, ABT_ID: 22, PNR: 0004702,", import.MailText)
        Assert.Equal("SQL: COMMIT TRANSACTION", sql.Last())
        ' A delivery without ATITK: IDENT "FNAM VNAM". A parcel: its EZ under the register number (the KG number).
        RunAll("dataimport-gst", New DataImport() With {.ImportPfad = NewFolder()})
        Assert.Single(TestHost.Statements("INSERT INTO T_FMS_PERSON (", "@IDENT=Lang Eva, @FNAM=Lang"))
        Assert.Single(TestHost.Statements("from ldb_tblez where", "@gbnr=01004, @eznr=77"))
        Assert.Single(TestHost.Statements("INSERT INTO LDB_TBLEZ", "@GBNR=01004, @EZNR=77"))
        ' The new state Österreich gets the next code after Deutschland's 1, and its Land is stored under it.
        Assert.Single(TestHost.Statements("INSERT INTO LDB_TABDL", "@staatkz=2,"))
        ' Detailbelegung: department Reinigung's filters gain the codes of both its new persons, one after the other.
        RunAll("dataimport-belegung", New DataImport() With {.ImportPfad = NewFolder()})
        ' Last() takes the final filter update of the run, which must hold both codes in this
        ' order.
        Assert.Contains("| @FILTER_DSTNRK='HAUS','REI',", TestHost.Statements("SET FILTER_DSTNRK=").Last())
        Assert.Contains("| @FILTER_DSTNRZK='HAUS-1','REI-2',", TestHost.Statements("SET FILTER_DSTNRZK=").Last())
    End Sub
    <Fact>
    Public Sub DataImportRollsBackEverythingWhenAProcedureLacksARequiredColumn()
        ' No CSV files are placed in the folder; the failure comes from the dataimport-fehler
        ' data.
        Dim import As New DataImport() With {.ImportPfad = NewFolder()}
        RunAll("dataimport-fehler", import)
        Dim sql = TestHost.Statements()
        ' The run must end with a rollback, and no department insert may appear anywhere in the
        ' log.
        Assert.Equal("SQL: ROLLBACK TRANSACTION", sql.Last())
        Assert.DoesNotContain(sql, Function(s) s.StartsWith("SQL: INSERT INTO T_FM_ABTEILUNG"))
        ' The mail text names the missing column DSTNRK.
        Assert.Contains("Personaldtenimport - Zu wenig Daten angegeben, Feld: DSTNRK fehlt.", import.MailText)
    End Sub
    <Fact>
    Public Sub DataImportReportsFilesThatFailToLoadAsErrors()
        ' A sheet with a repeated column, and a date pattern that can't be formatted.
        Dim folder = NewFolder()
        ' Two columns both named NAME make the sheet fail to load. The message below carries the
        ' full path exactly as Path.Combine builds it.
        File.WriteAllText(Path.Combine(folder, "Import_Abteilungen.csv"), "NAME;NAME" & vbLf & "A;B" & vbLf)
        Dim import As New DataImport() With {.ImportPfad = folder, .Import_FilenamePersonendatenDatumformat = "Q"}
        RunAll("dataimport-fehler", import)
        Assert.Contains("ERROR: Fehler beim Einlesen des Files " & Path.Combine(folder, "Import_Abteilungen.csv"), import.MailText)
        Assert.Contains("ERROR: Fehler beim Laden der Importfiles", import.MailText)
    End Sub
End Class
