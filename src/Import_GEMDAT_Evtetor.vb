' Workflow activity that rebuilds a set of database tables from fixed-width text exports in a
' configured folder, then blanks six columns of the DN table. Execute obtains a data source from
' the configuration service and hands it to ImmportGemDatDatenEvtetor. That method first reloads
' the column catalogue file into TableColNames. It then has AnalyseHeader inspect each accepted
' file, and finally drops, recreates and fills one table per file that passed the check and has
' catalogue rows. Progress and errors are appended to MailTextEvtetor through LogInfo and
' LogError, so that property holds the run's log once Execute returns.
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL.PM.Parameters
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.XMLStructure
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Loads the listed personnel text exports from ImportPfadEvtetor into DI_GEMDAT tables, then
''' blanks sensitive DN fields. The progress text is collected in MailTextEvtetor.
''' </summary>
<Serializable()> _
Public Class Import_GEMDAT_Evtetor
    Inherits Activity


    ''' <summary>
    ''' Folder scanned for both the export files and the column catalogue; it defaults to an empty
    ''' string when the workflow does not bind it.
    ''' </summary>
    Public Shared ImportPfadEvtetorProperty As DependencyProperty = DependencyProperty.Register("ImportPfadEvtetor", GetType(System.String), GetType(Import_GEMDAT_Evtetor), New PropertyMetadata(""))
    Public Property ImportPfadEvtetor() As System.String
        Get
            Return System.Convert.ToString(MyBase.GetValue(Import_GEMDAT_Evtetor.ImportPfadEvtetorProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(Import_GEMDAT_Evtetor.ImportPfadEvtetorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Without a configuration service nothing is imported and the activity still closes; otherwise
    ''' the whole import runs synchronously inside this call.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim configservice As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configservice Is Nothing Then


            Dim mgr As TORTERIODataSource = configservice.GetOrCreateDatasource("GemDat")

            Call ImmportGemDatDatenEvtetor(mgr)



        End If

        Return ActivityExecutionStatus.Closed
    End Function


    Public Property MailTextEvtetor() As String
        Get
            Return Convert.ToString(MyBase.GetValue(MailTextEvtetorProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(MailTextEvtetorProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered without a default value; the getter's Convert.ToString turns an unset value into
    ''' an empty string, so the first appended log line starts the text.
    ''' </summary>
    Public Shared MailTextEvtetorProperty As DependencyProperty = DependencyProperty.Register("MailTextEvtetor", GetType(String), GetType(Import_GEMDAT_Evtetor))


    ''' <summary>
    ''' All work sits in one Try block, so an exception from any file or SQL statement skips every
    ''' later table and also the blanking step, leaving an ERROR line as the last log entry.
    ''' </summary>
    Public Sub ImmportGemDatDatenEvtetor(ByVal ds As TORTERIODataSource)
        Try

            Dim Importpfad = ImportPfadEvtetor

            ' Exclusion is checked before inclusion, so a name on both lists is skipped;
            ' List.Contains compares names exactly, so case must match.
            Dim GemDatToExclude As New List(Of String)  'GemDatToExclude-> diese Files werden nicht berücksichtigt
            GemDatToExclude.Add("ND135_col.txt")
            GemDatToExclude.Add("ND135_tab.txt")

            Dim GemDatToInclude As New List(Of String)  'GemDatInclude-> wenn der Wert mit TRUE belegt ist, werden nur diese Tabellen importiert, ist die List 0 werden alle Tabellen importiert
            GemDatToInclude.Add("ND135_DN.txt")
            GemDatToInclude.Add("ND135_ABTEILUNG.txt")
            GemDatToInclude.Add("ND135_BERUF.txt")
            GemDatToInclude.Add("ND135_DN_ERREICHBAR.txt")
            GemDatToInclude.Add("ND135_DNKST.txt")
            GemDatToInclude.Add("ND135_KST.txt")
            GemDatToInclude.Add("ND135_EINTRITT.txt")

            Dim GemdatTableColNames = "ND135_col.txt" 'Table and colname

            Dim starttime = Now
            Call LogInfo("Beginn Import")
            Dim anzahlIO As Integer = 0
            Dim anzahlnichtIO As Integer = 0
            Dim anzahlEmpty As Integer = 0

            ' Keyed by file name without extension; collects the AnalyseHeader results that the
            ' table-building loop walks afterwards.
            Dim ht As New Dictionary(Of String, AnalyseHeader)

            ' The catalogue is read before the old rows are deleted, so a missing catalogue file
            ' aborts the run with the previous TableColNames contents still in place.
            Dim lines2 As String() = System.IO.File.ReadAllLines(Importpfad + "\" + GemdatTableColNames)
            Dim delTable As String = "Delete from DI_GEMDAT.TableColNames"
            ds.ExcecuteNonQuery(delTable)

            Dim Splitheaderline As String() = Nothing

            ' Line index 0 falls through both branches and is ignored, index 1 is skipped
            ' explicitly, index 2 supplies the column widths, and data rows start at index 3 and
            ' stop at the first empty line.
            For i = 0 To lines2.Length - 1
                If i = 1 Then
                    Continue For
                End If

                If i = 2 Then
                    ' The lengths of the pipe-separated segments are the fixed field widths of the
                    ' following rows; with segments of length 3, 10 and 12 the table name is read
                    ' at offset 4 (width 10), the column name at 15 (width 12) and the data type
                    ' from 28 to the end of the line, each offset skipping one separator.
                    Splitheaderline = lines2(i).Split("|"c)
                    Dim lenSplit1 = Splitheaderline(1).Length
                    Dim lenSplit2 = Splitheaderline(2).Length
                    Dim lenSplit3 = Splitheaderline(3).Length

                Else
                    If i >= 3 Then

                        Dim line = lines2(i)

                        If line = String.Empty Then
                            Exit For
                        End If

                        ' A row shorter than the header widths makes Substring throw, which ends
                        ' the whole import through the outer Catch.
                        Dim insu As New BLL.InsertUpateManager(ds, "DI_GEMDAT.TableColNames")

                        insu.AddDataParameter("Tablename", line.ToString.Substring(Splitheaderline(0).Length + 1, Splitheaderline(1).Length).TrimEnd(" "c))
                        insu.AddDataParameter("Columnname", line.ToString.Substring(Splitheaderline(0).Length + Splitheaderline(1).Length + 2, Splitheaderline(2).Length).TrimEnd(" "c))
                        Dim startEinsatz As Integer = Splitheaderline(0).Length + Splitheaderline(1).Length + Splitheaderline(2).Length + 3
                        insu.AddDataParameter("DataType", line.ToString.Substring(startEinsatz, line.Length - startEinsatz).TrimEnd(" "c))

                        insu.PerformInsert()
                    End If

                End If


            Next

            ' GetFiles lists only the top folder, in no guaranteed order.
            Dim files As String() = Directory.GetFiles(Importpfad)

            Dim TextdateiFirstLine = New AnalyseHeader
            For Each file In files

                Dim filename = Path.GetFileName(file)

                If GemDatToExclude.Contains(filename) Then '----> Die Datei ist unter den "ZuEreschließende" Dateien und wird deswegen nicht berücksichtigt

                    Call LogInfo("File (" + filename + ") wird nicht berücksichtigt(ExludeFiles)")
                    Continue For
                End If

                If GemDatToInclude.Contains(filename) Or GemDatToInclude.Count = 0 Then
                    TextdateiFirstLine = New AnalyseHeader
                    ' ControlHeader fills the result the later loop relies on; failing files are
                    ' still added to ht so that loop can log why they were not imported.
                    TextdateiFirstLine.ControlHeader(ds, file, "ND135")
                    ht.Add(Path.GetFileNameWithoutExtension(file), TextdateiFirstLine)
                    Call LogInfo(TextdateiFirstLine.Logging)
                    If TextdateiFirstLine.FilePruefungBestanden Then
                        Call LogInfo("Prüfung OK")
                        anzahlIO += 1
                    ElseIf Not TextdateiFirstLine.FilePruefungBestanden Then
                        Call LogInfo("Prüfung NICHT")
                        anzahlnichtIO += 1
                    End If
                    ' LeereZeile is counted separately from pass or fail and can coincide with
                    ' either.
                    If TextdateiFirstLine.LeereZeile Then
                        anzahlEmpty += 1
                    End If
                Else
                    Call LogInfo("File (" + filename + ") wird nicht berücksichtigt(nicht in den IncludedFiles)")
                    Continue For
                End If

            Next

            Call LogInfo("Überprüfung ok bei " + anzahlIO.ToString + " Files")
            Call LogInfo("Überprüfung NICHT ok bei " + anzahlnichtIO.ToString + " Files")
            Call LogInfo("Dateien in denen es keine Daten gibt " + anzahlEmpty.ToString)
            Dim anztab = 0
            ' A table is rebuilt only when the catalogue has rows for its name and the file passed
            ' the check; otherwise a log line records which condition failed.
            For Each Tab As AnalyseHeader In ht.Values
                anztab += 1
                Dim runquery = "select * from DI_GEMDAT.tablecolnames where TableName='" + Tab.Tabellenname.Replace("'", "''") + "'"

                Dim dt = ds.RunQuery(runquery)
                If dt.Rows.Count > 0 Then
                    If Tab.FilePruefungBestanden Then


                        ' object_id with type U yields NULL unless a user table of that name
                        ' exists; the query is run again after a possible drop, so creation
                        ' happens once the table is gone.
                        Dim vorhanden = "select object_id('DI_GEMDAT." + Tab.Tabellenname.Replace("'", "''") + "','U') as vorh"
                        If Not IsDBNull(ds.RunQuery(vorhanden).Rows(0).Item("vorh")) Then
                            Dim Droptable = "drop table DI_GEMDAT." + QuoteName(Tab.Tabellenname)
                            ds.ExcecuteNonQuery(Droptable)

                            Call LogInfo("Tabelle bereits vorhanden. Tabelle wurden gelöscht (" + Tab.Tabellenname + "')")
                        End If

                        If IsDBNull(ds.RunQuery(vorhanden).Rows(0).Item("vorh")) Then

                            Dim IDinTable As Integer = 1
                            Dim nameColl As New List(Of String)
                            Dim createtable = "create table DI_GEMDAT." + QuoteName(Tab.Tabellenname) + " (" + vbCrLf
                            ' Every column is created as nvarchar(max) in the order of
                            ' SpalteLaenge.Keys; a name already seen gets its 1-based position
                            ' appended, so a repeated X in third position becomes X_3.
                            For Each col In Tab.SpalteLaenge.Keys
                                Dim datatype = " nvarchar(max)"
                                If nameColl.Contains(col) Then
                                    createtable += QuoteName(col.Trim(" "c) + "_" + IDinTable.ToString) + " " + datatype + ","
                                Else
                                    createtable += QuoteName(col.Trim(" "c)) + " " + datatype + ","
                                End If
                                If Not nameColl.Contains(col) Then
                                    nameColl.Add(col)
                                End If
                                IDinTable += 1
                            Next

                            createtable = createtable.TrimEnd(","c) + ")"

                            ds.ExcecuteNonQuery(createtable)

                            ' The identity key is added after the data columns; because the
                            ' inserts below list their columns explicitly, Autoid is filled by the
                            ' server.
                            Dim addID = "alter table [DI_GEMDAT]." + QuoteName(Tab.Tabellenname) + " add  [Autoid] [int] IDENTITY(1,1) NOT NULL"
                            ds.ExcecuteNonQuery(addID)
                            addID = "alter table [DI_GEMDAT]." + QuoteName(Tab.Tabellenname) + " add primary key (Autoid) "
                            ds.ExcecuteNonQuery(addID)

                            Call LogInfo("Tabelle wurde angelegt " + Tab.Tabellenname)
                        End If

                        ' i counts lines read, starting at 1, and is compared with
                        ' StartRowImportAT to skip leading lines; lines read inside the column
                        ' loop do not advance it, the extra read after an insert does.
                        Dim i = 1
                        Call LogInfo("Beginn Daten schreiben in die Datenbank")
                        ' Encoding.Default is the system ANSI code page on .NET Framework, so the
                        ' files are decoded with it rather than UTF-8.
                        Using sr As New StreamReader(Tab.FilenameMitPfad, System.Text.Encoding.Default)

                            Dim anzZeilen As Integer = 0

                            While Not sr.EndOfStream

                                Dim line As String = sr.ReadLine()
                                If i >= Tab.StartRowImportAT Then
                                    ' Field offsets start at 6 on the first line of a record and
                                    ' at 0 on continuation lines.
                                    Dim startzeichennummer = 6
                                    Dim insertinDB = "insert into   DI_GEMDAT." + QuoteName(Tab.Tabellenname) + "(" + vbCrLf
                                    Dim spaltenmuster = ""
                                    Dim values = ""

                                    ' Lines whose counter equals one of the six listed values,
                                    ' empty lines and lines without the $~A~$ marker produce no
                                    ' insert.
                                    If i <> 50001 AndAlso i <> 50002 AndAlso i <> 50003 AndAlso i <> 100001 AndAlso i <> 100002 AndAlso i <> 100003 AndAlso line <> String.Empty AndAlso line.Contains("$~A~$") Then

                                        ' A line containing this text ends reading of the file;
                                        ' records before it are already inserted.
                                        If line.Contains("Zeilen ausge") Then
                                            Exit While
                                        End If

                                        Dim Muster As Integer = 1

                                        ' Each column takes SpalteLaenge(cname) characters and the
                                        ' offset then skips one separator; with widths 5 and 8 the
                                        ' fields are read at 6..10 and 12..19 and the next starts
                                        ' at 21.
                                        For Each cname In Tab.SpalteLaenge.Keys
                                            ' In Visual Basic a Nothing string compares equal to
                                            ' String.Empty, so once a continuation read passes the
                                            ' end of the file the remaining columns are left out
                                            ' of the insert.
                                            If line <> String.Empty Then


                                                spaltenmuster += QuoteName(cname.ToString.TrimStart(" "c).TrimEnd(" "c)) + ","

                                                ' Single quotes become underscores and surrounding
                                                ' spaces are removed; a line shorter than the
                                                ' current offset plus width makes Substring throw.
                                                values += "'" + line.ToString.Substring(startzeichennummer, Tab.SpalteLaenge(cname)).ToString.Replace("'", "_").TrimStart(" "c).TrimEnd(" "c) + "',"
                                                startzeichennummer += Tab.SpalteLaenge(cname) + 1
                                                ' For a two-line record, reaching the first line's
                                                ' column count switches to the next line with offset
                                                ' 0; the three-line case does the same when Muster
                                                ' reaches AnzahlDerSpaltenZweiteZeile.
                                                If Muster = Tab.AnzahlDerSpaltenErsteZeile AndAlso Tab.DoppelteUeberschriften Then
                                                    startzeichennummer = 0
                                                    line = sr.ReadLine
                                                End If
                                                If Muster = Tab.AnzahlDerSpaltenZweiteZeile AndAlso Tab.DreifacheUeberschriften Then
                                                    startzeichennummer = 0
                                                    line = sr.ReadLine
                                                End If
                                                Muster += 1
                                            End If
                                        Next

                                        insertinDB += spaltenmuster.TrimEnd(","c) + ") values (" + values.TrimEnd(","c) + ")"

                                        ' Each record is sent as its own statement with 200 as
                                        ' timeout, so a large file means one round trip per row.
                                        ds.RunQueryTimeOut(insertinDB, 200)
                                        anzZeilen += 1

                                        ' The discarded line is also counted in i; the three-line
                                        ' case reads nothing extra here.
                                        If Tab.DoppelteUeberschriften Then '<=== Die zweite Zeile wird auch übersprungen
                                            line = sr.ReadLine
                                            i += 1
                                        ElseIf Tab.DreifacheUeberschriften Then
                                        End If

                                    End If

                                End If
                                i += 1
                            End While
                            Call LogInfo(anzZeilen.ToString + " Zeilen in die Tabelle " + Tab.Tabellenname + " importiert")
                        End Using
                    Else
                        Call LogInfo("File hat bei der Analyse die Prüfung nicht bestanden " + Tab.FilenameMitPfad)
                    End If ' File hat Prüfung bestanden
                Else ' In der DB ist zu der ankommenden Datei nichts eingetragen
                    Call LogInfo("zu der Tabelle " + Tab.Tabellenname + " gibt es keine Information im TableColNames")
                End If
            Next

            'Entfernung der sensiblen Daten
            Call EntfernungSensibleDaten(ds)

            Dim endtime = Now
            Dim timediff = DateDiff(DateInterval.Second, starttime, endtime)
            Call LogInfo("Import fertig")
            Call LogInfo("Dauer:" + timediff.ToString)
        Catch ex As Exception
            ' Only the message is logged, not the stack trace, and nothing is rethrown.
            Call LogError("Fehler beim Import der Tabellen" + vbCrLf + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after all tables, including a freshly recreated DN table; the update has no WHERE
    ''' clause and touches every row, and its own Catch logs a missing table or column without
    ''' rethrowing.
    ''' </summary>
    Private Sub EntfernungSensibleDaten(ByVal ds As TORTERIODataSource)
        Try
            Call LogInfo("Beginn Entfernung der sensiblen Daten")
            'Entfernung der sensiblen Daten am 5.8.2022
            Dim delQuery = "update [DI_GEMDAT].[DN] set dn_strasse='',dn_tel='',dn_bn_blz='',dn_kto='',dn_svnr='',dn_gem_plz=''"

            ds.ExcecuteNonQuery(delQuery)

            Call LogInfo("Ende Entfernung der sensiblen Daten")
            'Ende Entfernung der sensiblen Daten
        Catch ex As Exception
            Call LogError("Fehler beim Entfernen der sensiblen Daten" + vbCrLf + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteName(ByVal name As String) As String
        Return "[" + name.Replace("]", "]]") + "]"
    End Function

    Private Sub LogInfo(ByVal s As String)
        ' The log lives only in MailTextEvtetor and grows with every call. Each line is stamped
        ' as yyyy.MM.dd HH:mm:ss.
        MailTextEvtetor += Now.ToString("yyyy.MM.dd HH:mm:ss") + ", INFO: " + s + vbCrLf
    End Sub

    ''' <summary>
    ''' Same line format as LogInfo with ERROR; when an exception is passed, its full ToString text
    ''' follows directly after the line break.
    ''' </summary>
    Private Sub LogError(ByVal s As String, Optional ByVal ex As Exception = Nothing)
        MailTextEvtetor += Now.ToString("yyyy.MM.dd HH:mm:ss") + ", ERROR: " + s + vbCrLf + If(ex Is Nothing, "", ex.ToString())

    End Sub
End Class
