' Imports fixed-width text exports from one directory into SQL Server tables as a workflow step,
' and records progress as accumulated text. Execute obtains the GemDat data source and runs the
' import. The import first reloads DI_GEMDAT.TableColNames from a column-specification file,
' because AnalyseHeader.ControlHeader reads column names from that table by position. Each
' selected file is then analysed by its own AnalyseHeader, which measures column widths from dash
' separator lines and detects records that span two or three physical lines. Files that pass have
' their table dropped, recreated and filled row by row. Finally, selected personal-data columns of
' the DN table are overwritten with empty strings, and every step is logged into MailText.
Imports System.Text
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports TORTERIO.Log
Imports System.IO

Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure.Interfaces
Imports TORTERIO.PM.Services
Imports TORTERIO.RKV
Imports TORTERIO.BLL

''' <summary>
''' Workflow activity whose whole work happens synchronously inside Execute; ImportPfad supplies the
''' input directory and MailText collects the log text.
''' </summary>
<Serializable()>
Public Class Import_GEMDAT
    Inherits Activity


    ''' <summary>
    ''' Registered with an empty default. The import appends a backslash and a file name to it, so
    ''' it must name a directory without a trailing separator.
    ''' </summary>
    Public Shared ImportPfadProperty As DependencyProperty = DependencyProperty.Register("ImportPfad", GetType(String), GetType(Import_GEMDAT), New PropertyMetadata(""))


    Public Property ImportPfad As String
        Get
            Return CStr(MyBase.GetValue(ImportPfadProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(ImportPfadProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns Closed as soon as the import returns. When no DefaultConfigurationService is
    ''' registered, nothing is imported and no log line is written. Failures inside the import are
    ''' caught there and only show up in MailText, so the activity still reports Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then
            Dim ds As TORTERIODataSource = configurationService.GetOrCreateDatasource("GemDat")
            ImmportGemDatDatenAnsfelden(ds)
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Registered without a default, so it starts as Nothing. VB string concatenation treats
    ''' Nothing as empty, which lets LogInfo append from the first call. This class only ever
    ''' appends to it and never clears it.
    ''' </summary>
    Public Shared MailTextProperty As DependencyProperty = DependencyProperty.Register("MailText", GetType(String), GetType(Import_GEMDAT))

    Public Property MailText As String
        Get
            Return CStr(MyBase.GetValue(MailTextProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(MailTextProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Runs the whole import inside one Try. Any exception, such as a missing specification file or
    ''' a data line shorter than its columns, ends the remaining files. It also skips the later
    ''' removal of personal data, and only the message is logged.
    ''' </summary>
    Sub ImmportGemDatDatenAnsfelden(ByVal ds As TORTERIODataSource)
        Try
            '  Die Tabellendefinition soll erst importiert werden, 
            '  dann muss jedes File einzelnein analysiert werden im Bezug auf Spaltenbreite, Kopfzeilen.....
            Dim ImportVerzeichisPfad = ImportPfad

            ' Files named here are never analysed as data files, even if the include list below
            ' named them.
            Dim AuszulassendeFiles As New List(Of String)
            AuszulassendeFiles.Add("OG267_col.txt")
            AuszulassendeFiles.Add("OG267_tab.txt")
            ' When this list is non-empty, only the files named here are imported. The filter
            ' further down admits every non-excluded file only if this list is left empty.
            Dim NurDieDateien As New List(Of String)
            NurDieDateien.Add("OG267_DN.txt")
            NurDieDateien.Add("OG267_ABTEILUNG.txt")
            NurDieDateien.Add("OG267_BERUF.txt")
            NurDieDateien.Add("OG267_DN_ERREICHBAR.txt")
            NurDieDateien.Add("OG267_DNKST.txt")
            NurDieDateien.Add("OG267_KST.txt")
            NurDieDateien.Add("OG267_EINTRITT.txt")
            Dim FileMitTableSpecifications = "OG267_col.txt"
            Dim ImportStart = Now
            LogInfo("Beginn Import")
            Dim FilesOK = 0
            Dim FilesNIO = 0
            Dim FileMitKeineDaten = 0
            Dim dic As New Dictionary(Of String, AnalyseHeader)
            Dim arr As String() = Nothing
            ' Read before the delete below, so a missing specification file aborts the import with
            ' the old definitions still in place.
            Dim Lines = File.ReadAllLines(ImportVerzeichisPfad & "\" & FileMitTableSpecifications)

            Dim sql = "Delete from DI_GEMDAT.TableColNames"

            ' Definitions are replaced wholesale on every run, so TableColNames always mirrors the
            ' current specification file.
            ds.ExcecuteNonQuery(sql)
            ' Lines at index 0 and 1 of the specification are skipped. Index 2 is the separator
            ' row, whose pipe-delimited dash runs give the field widths. Each later line is one
            ' table/column/type definition, up to the first empty line.
            For l = 0 To Lines.Length - 1
                If l = 0 Then
                ElseIf l = 1 Then
                ElseIf l = 2 Then
                    ' arr keeps these segments for all following lines. arr(0) is the text before
                    ' the first bar, arr(1) the table-name width and arr(2) the column-name width;
                    ' the data type takes the rest of the line.
                    arr = Lines(l).Split("|")
                    Dim LaengeTab = arr(1).Length
                    Dim LaengCol = arr(2).Length
                    Dim LaengeDatentyp = arr(3).Length

                ElseIf l >= 3 Then
                    Dim Datalines = Lines(l)
                    If Datalines = String.Empty Then
                        Exit For
                    End If

                    ' One insert per definition line. ControlHeader later maps header columns onto
                    ' these rows by their position in its select result, so these rows decide the
                    ' column names.
                    Dim bdm = New BLL.InsertUpateManager(ds, "DI_GEMDAT.TableColNames")
                    ' Example: the separator |-----|--------|---- gives StartPos 0. The table name
                    ' is read at index 1 with length 5, and the column name at 0+2+5 = 7 with
                    ' length 8. The data type runs from 0+0+1+5+1+8+1 = 16 to the end of the line.
                    ' A definition line shorter than these offsets makes Substring throw and
                    ' aborts the whole import.
                    Dim StartPos = arr(0).Length
                    Dim LePos = 0
                    bdm.AddDataParameter("Tablename", Datalines.Substring(StartPos + 1, 1 + arr(1).Length - 1).TrimEnd(" "))
                    bdm.AddDataParameter("Columnname", Datalines.Substring(StartPos + 2 + arr(1).Length, 1 + arr(2).Length - 1).TrimEnd(" "))
                    Dim posDatenTyp = StartPos + LePos + 1 + arr(1).Length + 1 + arr(2).Length + 1
                    bdm.AddDataParameter("DataType", Datalines.Substring(posDatenTyp, Datalines.Length - posDatenTyp).TrimEnd(" "))
                    bdm.PerformInsert()
                End If
            Next


            ' jetzt wurde die Tabllendefinition importiert
            ' die einzelnen Dateien müssen gesteuert werden.
            ' welche Dateien enthalten richtige Inhalte und wie viel Spalten in den einzelnen Tabelle???

            Dim FileEntries As String() = Directory.GetFiles(ImportVerzeichisPfad)
            Dim ahead As New AnalyseHeader
            ' Each file passes through the exclude and include filters. It then gets a fresh
            ' AnalyseHeader, whose result is stored under the file name without extension.
            For Each fileImport As String In FileEntries
                Dim filename = Path.GetFileName(fileImport)
                If AuszulassendeFiles.Contains(filename) Then
                    LogInfo("File (" & filename & ") wird nicht berücksichtigt(ExludeFiles)")
                    Continue For
                End If
                If NurDieDateien.Contains(filename) = False And NurDieDateien.Count <> 0 Then
                    LogInfo("File (" & filename & ") wird nicht berücksichtigt(nicht in den IncludedFiles)")
                    Continue For
                End If
                ' A new instance per file keeps the column widths and flags of one file from
                ' leaking into the next.
                ahead = New AnalyseHeader
                ahead.ControlHeader(ds, fileImport, "OG267")
                dic.Add(Path.GetFileNameWithoutExtension(fileImport), ahead)
                LogInfo(ahead.Logging)
                ' A file whose table has no definition still counts as OK here, because
                ' ControlHeader clears the pass flag only for empty files or on exceptions. Such a
                ' file is skipped later in the import loop.
                If ahead.FilePruefungBestanden = True Then
                    LogInfo("Prüfung OK")
                    FilesOK += 1
                ElseIf ahead.FilePruefungBestanden = False Then
                    LogInfo("Prüfung NICHT")
                    FilesNIO += 1
                End If
                ' Empty files also have the pass flag cleared, so they are counted both here and
                ' as not OK.
                If ahead.LeereZeile = True Then
                    FileMitKeineDaten += 1
                End If
            Next
            LogInfo("Überprüfung ok bei " & FilesOK & " Files")
            LogInfo("Überprüfung NICHT ok bei " & FilesNIO & " Files")
            LogInfo("Dateien in denen es keine Daten gibt " & FileMitKeineDaten)
            ' dic mit Information, 
            ' DoppelteÜberschriften oder DrieKopfzeile
            ' Start DatenImport
            ' wenn mehr als 2 Zeilen im HEader 
            ' wieviel Spalten pro Header

            Dim zaehlerVONDIC = 0
            ' Import loop: only files that have definitions in TableColNames and passed the check
            ' are loaded. Each such table is rebuilt from scratch, so a run replaces earlier data
            ' rather than adding to it.
            For Each head In dic.Values
                zaehlerVONDIC += 1

                ' Single quotes are doubled because the name is embedded in a SQL string literal.
                Dim sqlColNames = "select * from DI_GEMDAT.tablecolnames where TableName='" & head.Tabellenname.Replace("'", "''") & "'"
                Dim dtColNames = ds.RunQuery(sqlColNames)
                If dtColNames.Rows.Count > 0 Then
                    If head.FilePruefungBestanden = True Then
                        ' object_id with type U returns NULL when no user table of that name
                        ' exists. The name is bracket-quoted first and then quote-doubled for the
                        ' surrounding literal; for example, O'X becomes [O''X] inside the string.
                        Dim SqlCheckTableVorhanden = "select object_id('DI_GEMDAT." & QuoteName(head.Tabellenname).Replace("'", "''") & "','U') as vorh"
                        Dim IsVorhandenTbl = ds.RunQuery(SqlCheckTableVorhanden).Rows(0)("vorh")
                        If Not IsDBNull(IsVorhandenTbl) Then
                            ' Dropping an existing table discards all rows from the previous
                            ' import of this file.
                            Dim sqlCreate = "drop table DI_GEMDAT." & QuoteName(head.Tabellenname)
                            ds.ExcecuteNonQuery(sqlCreate)
                            LogInfo("Tabelle bereits vorhanden. Tabelle wurden gelöscht (" & head.Tabellenname & "')")
                        End If

                        ' Checked again, so the create runs only once the drop has taken effect.
                        IsVorhandenTbl = ds.RunQuery(SqlCheckTableVorhanden).Rows(0)("vorh")
                        If IsDBNull(IsVorhandenTbl) Then
                            Dim counter = 1
                            Dim colliste As New List(Of String)
                            ' Every column is nvarchar(max), whatever type the specification
                            ' gives. Column order follows the key order of SpalteLaenge, which is
                            ' the same order the insert loop walks below.
                            Dim sqlCreate = "create table DI_GEMDAT." & QuoteName(head.Tabellenname) & " (" & vbNewLine
                            For Each col In head.SpalteLaenge.Keys
                                Dim datentyp = " nvarchar(max)"
                                If colliste.Contains(col) Then
                                    sqlCreate = sqlCreate & QuoteName(col & "_" & counter) & " " & datentyp & ","
                                Else
                                    sqlCreate = sqlCreate & QuoteName(col) & " " & datentyp & ","
                                End If
                                If Not colliste.Contains(col) Then
                                    colliste.Add(col)
                                End If
                                counter += 1
                            Next
                            ' TrimEnd removes the comma after the last column. With no columns at
                            ' all, the column list is empty, the create fails and the import
                            ' aborts.
                            sqlCreate = sqlCreate.TrimEnd(",") & ")"
                            ds.ExcecuteNonQuery(sqlCreate)





                            ' The identity column is added after the data columns and becomes the
                            ' primary key. Inserts name their columns explicitly, so the server
                            ' fills Autoid.
                            sqlCreate = "alter table [DI_GEMDAT]." & QuoteName(head.Tabellenname) & " add  [Autoid] [int] IDENTITY(1,1) NOT NULL"
                            ds.ExcecuteNonQuery(sqlCreate)
                            sqlCreate = "alter table [DI_GEMDAT]." & QuoteName(head.Tabellenname) & " add primary key (Autoid) "
                            ds.ExcecuteNonQuery(sqlCreate)
                            LogInfo("Tabelle wurde angelegt " & head.Tabellenname)
                        End If
                        LogInfo("Beginn Daten schreiben in die Datenbank")
                        ' LineCounter is the 1-based number of the line last read. It is compared
                        ' with StartRowImportAT and with the fixed line numbers below.
                        Dim LineCounter = 1
                        ' Daten aus File einlesen
                        Using streamer As StreamReader = New StreamReader(head.FilenameMitPfad, System.Text.Encoding.Default)
                            Dim c = 0
                            Do While Not streamer.EndOfStream
                                Dim Zeile = streamer.ReadLine


                                If LineCounter < head.StartRowImportAT Then
                                    LineCounter += 1
                                    Continue Do
                                End If
                                ' Fields of a row line start at character index 6. Each next field
                                ' starts one past the end of the previous one, which skips the
                                ' separator.
                                Dim startposCounter = 6
                                Dim sqlInsert = "insert into   DI_GEMDAT." & QuoteName(head.Tabellenname) & "(" & vbNewLine
                                Dim ColListe As String = ""
                                Dim ValueListe As String = ""

                                ' The lines that LineCounter numbers 50001 to 50003 and 100001 to
                                ' 100003 are dropped without being inserted.
                                If LineCounter = 50001 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                If LineCounter = 50002 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                If LineCounter = 50003 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                If LineCounter = 100001 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                If LineCounter = 100002 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                If LineCounter = 100003 Then
                                    LineCounter += 1

                                    Continue Do
                                End If
                                ' Blank lines, and lines without the $~A~$ marker, are not data
                                ' rows and are skipped.
                                If Zeile = String.Empty Then
                                    LineCounter += 1
                                    Continue Do
                                End If

                                If Zeile.Contains("$~A~$") = False Then
                                    LineCounter += 1
                                    Continue Do
                                End If


                                ' Only lines containing the marker reach this check, so a line
                                ' with this text ends reading only when it also carries the
                                ' marker.
                                If Zeile.Contains("Zeilen ausge") Then
                                    Exit Do
                                End If

                                ' ColCnt is the 1-based position of the column being read. It
                                ' decides when a record continues on the next physical line.
                                Dim ColCnt = 1
                                For Each Colkey In head.SpalteLaenge.Keys
                                    ' Stops filling columns once a continuation read returns an
                                    ' empty line or end of file, because VB compares Nothing as
                                    ' equal to String.Empty. The insert then has fewer columns.
                                    If Zeile = String.Empty Then
                                        Exit For
                                    End If
                                    ColListe = ColListe & QuoteName(Colkey.ToString.TrimStart(" ").TrimEnd(" ")) & ","
                                    ' Substring throws if the line is shorter than the expected
                                    ' field, which aborts the import. Apostrophes are replaced by
                                    ' underscores rather than escaped, so stored values differ
                                    ' from the file at those characters.
                                    ValueListe = ValueListe & "'" & Zeile.ToString.Substring(startposCounter, head.SpalteLaenge(Colkey)).ToString.Replace("'", "_").TrimStart(" ").TrimEnd(" ") & "',"

                                    startposCounter = startposCounter + head.SpalteLaenge(Colkey) + 1
                                    ' After the last column of the first header line, a two-line
                                    ' record continues on the next physical line. Fields on that
                                    ' line start at index 0 instead of 6.
                                    If ColCnt = head.AnzahlDerSpaltenErsteZeile Then
                                        If head.DoppelteUeberschriften = True Then
                                            ' bei doppelter Üerschrift zweite Zeile immer Splate 1
                                            startposCounter = 0
                                            Zeile = streamer.ReadLine
                                        End If

                                    End If
                                    ' AnzahlDerSpaltenZweiteZeile is a running total. With 10
                                    ' columns in the first line and 7 in the second, the line
                                    ' switches happen after column 10 and after column 17.
                                    If ColCnt = head.AnzahlDerSpaltenZweiteZeile Then
                                        If head.DreifacheUeberschriften = True Then
                                            startposCounter = 0
                                            Zeile = streamer.ReadLine
                                        End If
                                    End If
                                    ColCnt += 1
                                Next

                                sqlInsert = sqlInsert & ColListe.TrimEnd(",") & ") " & "values (" & ValueListe.TrimEnd(",") & ")"
                                ' One statement per record, with a timeout argument of 200 and no
                                ' surrounding transaction, so rows inserted before a failure stay
                                ' in the table.
                                ds.RunQueryTimeOut(sqlInsert, 200)
                                c += 1


                                ' For two-line layouts, one more line after the record is read,
                                ' discarded and counted in LineCounter.
                                If head.DoppelteUeberschriften = True Then
                                    Zeile = streamer.ReadLine
                                    LineCounter += 1
                                End If
                                If head.DreifacheUeberschriften = True Then
                                End If

                                LineCounter += 1

                            Loop
                            LogInfo(c & " Zeilen in die Tabelle " & head.Tabellenname & " importiert")
                        End Using
                    Else
                        LogInfo("File hat bei der Analyse die Prüfung nicht bestanden " & head.FilenameMitPfad)
                    End If
                Else
                    LogInfo("zu der Tabelle " & head.Tabellenname & " gibt es keine Information im TableColNames")
                End If
            Next

            ' jetzt den import nachbearbeiten
            ' strasse
            ' telefon
            ' BLZ
            ' Kontoonummer
            ' svnr

            EntfernungSensibleDaten(ds)

            Dim ImportEnd = Now
            ' Duration in whole seconds between the start and end of the import, logged below.
            Dim diffDatum = DateDiff(DateInterval.Second, ImportStart, ImportEnd)

            LogInfo("Import fertig")
            LogInfo("Dauer:" & diffDatum)
        Catch ex As Exception
            ' Only the message is logged; the exception object itself is not passed to LogError.
            LogError("Fehler beim Import der Tabellen" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites six personal-data columns with empty strings in every row of the DN table. Its
    ''' own Try limits a failure, such as a missing DN table, to one logged error.
    ''' </summary>
    Private Sub EntfernungSensibleDaten(ByVal ds As TORTERIODataSource)
        Try
            LogInfo("Beginn Entfernung der sensiblen Daten")
            Dim sql = "update [DI_GEMDAT].[DN] set dn_strasse='',dn_tel='',dn_bn_blz='',dn_kto='',dn_svnr='',dn_gem_plz=''"
            ds.ExcecuteNonQuery(sql)
            LogInfo("Ende Entfernung der sensiblen Daten")
        Catch ex As Exception
            LogError("Fehler beim Entfernen der sensiblen Daten" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one timestamped INFO line to MailText, so every message of the import ends up in
    ''' that single string.
    ''' </summary>
    Private Sub LogInfo(ByVal s As String)
        MailText = MailText & Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbNewLine
    End Sub
    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket; for example, a]b becomes
    ''' [a]]b]. This lets names taken from files be used as SQL Server identifiers.
    ''' </summary>
    Private Shared Function QuoteName(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    ''' Uses the same format as LogInfo with ERROR, plus the full exception text when an exception
    ''' is given.
    ''' </summary>
    Private Sub LogError(ByVal s As String, Optional ByVal ex As Exception = Nothing)
        MailText = MailText & Now.ToString("yyyy.MM.dd HH:mm:ss") & ", ERROR: " & s & vbNewLine & If(ex Is Nothing, "", ex.ToString)
    End Sub
End Class

''' <summary>
''' Result of analysing the first seven lines of one data file. It holds the table the file maps to,
''' the width of each column, whether records span two or three lines, where data starts, and
''' whether the file may be imported.
''' </summary>
Public Class AnalyseHeader
    Private m_DoppelteUeberschriften As Boolean = False
    Private m_DreifacheUeberschriften As Boolean = False
    ''' <summary>
    ''' Maps column name to width in characters, in header order. Duplicate names get a suffix, so
    ''' every column keeps its own entry.
    ''' </summary>
    Private m_SpaltenLaenge As New Dictionary(Of String, Integer)
    Private m_Filename As String = ""
    Private m_FilenameMitPfad As String = ""

    Private m_Tabellenname As String = ""
    Private m_Logging As String = ""
    ''' <summary>
    ''' Set true at the start of ControlHeader and cleared only for empty files or on an exception.
    ''' </summary>
    Private m_FilePruefungBestanden As Boolean = False
    Private m_LeereZeilen As Boolean = False
    ''' <summary>
    ''' Raw copies of the first seven file lines; lines beyond the end of the file stay empty.
    ''' </summary>
    Private m_Line1 As String = ""
    Private m_Line2 As String = ""
    Private m_Line3 As String = ""
    Private m_Line4 As String = ""
    Private m_Line5 As String = ""
    Private m_Line6 As String = ""
    Private m_Line7 As String = ""


    ''' <summary>
    ''' 1-based line at which data rows begin: 4 by default, 6 for two header lines and 8 for three.
    ''' </summary>
    Private m_StartRowImportAT As Integer = 4

    ''' <summary>
    ''' Number of columns found in the first header line. After this many columns, the import
    ''' continues on the next physical line.
    ''' </summary>
    Private m_AnzahlDerSpaltenErsteZeile As Integer = 1
    ''' <summary>
    ''' Cumulative column count after the second header line, not the count of that line alone.
    ''' </summary>
    Private m_AnzahlDerSpaltenZweiteZeile As Integer = 1

    Property DoppelteUeberschriften() As Boolean
        Get
            Return m_DoppelteUeberschriften
        End Get
        Set(ByVal value As Boolean)
            m_DoppelteUeberschriften = value
        End Set
    End Property

    Property DreifacheUeberschriften() As Boolean
        Get
            Return m_DreifacheUeberschriften
        End Get
        Set(ByVal value As Boolean)
            m_DreifacheUeberschriften = value
        End Set
    End Property

    Property SpalteLaenge() As Dictionary(Of String, Integer)
        Get
            Return m_SpaltenLaenge
        End Get
        Set(ByVal value As Dictionary(Of String, Integer))
            m_SpaltenLaenge = value
        End Set
    End Property

    Property Filename() As String
        Get
            Return m_Filename
        End Get
        Set(ByVal value As String)
            m_Filename = value
        End Set
    End Property
    Property FilenameMitPfad() As String
        Get
            Return m_FilenameMitPfad
        End Get
        Set(ByVal value As String)
            m_FilenameMitPfad = value
        End Set
    End Property
    Property Tabellenname() As String
        Get
            Return m_Tabellenname
        End Get
        Set(ByVal value As String)
            m_Tabellenname = value
        End Set
    End Property
    Property Logging() As String
        Get
            Return m_Logging
        End Get
        Set(ByVal value As String)
            m_Logging = value
        End Set
    End Property

    Property FilePruefungBestanden() As Boolean
        Get
            Return m_FilePruefungBestanden
        End Get
        Set(ByVal value As Boolean)
            m_FilePruefungBestanden = value
        End Set
    End Property
    Property LeereZeile() As Boolean
        Get
            Return m_LeereZeilen
        End Get
        Set(ByVal value As Boolean)
            m_LeereZeilen = value
        End Set
    End Property
    Property Line1() As String
        Get
            Return m_Line1
        End Get
        Set(ByVal value As String)
            m_Line1 = value
        End Set
    End Property
    Property Line2() As String
        Get
            Return m_Line2
        End Get
        Set(ByVal value As String)
            m_Line2 = value
        End Set
    End Property
    Property Line3() As String
        Get
            Return m_Line3
        End Get
        Set(ByVal value As String)
            m_Line3 = value
        End Set
    End Property
    Property Line4() As String
        Get
            Return m_Line4
        End Get
        Set(ByVal value As String)
            m_Line4 = value
        End Set
    End Property
    Property Line5() As String
        Get
            Return m_Line5
        End Get
        Set(ByVal value As String)
            m_Line5 = value
        End Set
    End Property
    Property Line6() As String
        Get
            Return m_Line6
        End Get
        Set(ByVal value As String)
            m_Line6 = value
        End Set
    End Property
    Property Line7() As String
        Get
            Return m_Line7
        End Get
        Set(ByVal value As String)
            m_Line7 = value
        End Set
    End Property

    Property StartRowImportAT() As Integer
        Get
            Return m_StartRowImportAT
        End Get
        Set(ByVal value As Integer)
            m_StartRowImportAT = value
        End Set
    End Property

    Property AnzahlDerSpaltenErsteZeile() As Integer
        Get
            Return m_AnzahlDerSpaltenErsteZeile
        End Get
        Set(ByVal value As Integer)
            m_AnzahlDerSpaltenErsteZeile = value
        End Set
    End Property
    Property AnzahlDerSpaltenZweiteZeile() As Integer
        Get
            Return m_AnzahlDerSpaltenZweiteZeile
        End Get
        Set(ByVal value As Integer)
            m_AnzahlDerSpaltenZweiteZeile = value
        End Set
    End Property

    ''' <summary>
    ''' Fills this instance from one file. DI_GEMDAT.TableColNames must already hold the
    ''' definitions, because the n-th width found in the separator lines is named after the n-th
    ''' definition row for the table.
    ''' </summary>
    Sub ControlHeader(ByVal ds As TORTERIODataSource, ByVal tFileImport As String, ByVal KundenPreFix As String)
        Try


            m_Logging = "Analyse für das File:" & tFileImport & vbNewLine
            Dim weiterAnalysieren = True
            Dim counterZeilenEinlesen = 1
            Dim counterSpalten = 1 ' COunter der fortlaufend erhöht wird, kann auch hhher als 10 sein 
            Dim counterIndexLaengeCol = 0
            m_SpaltenLaenge.Clear()

            m_FilePruefungBestanden = True
            m_Filename = Path.GetFileNameWithoutExtension(tFileImport)
            ' Example: prefix OG267 and file OG267_DNKST.txt give the table name DNKST. Replace
            ' removes the prefix wherever it occurs in the name.
            m_Tabellenname = Path.GetFileNameWithoutExtension(tFileImport).ToString.Replace(KundenPreFix & "_", "")
            m_FilenameMitPfad = tFileImport
            Dim sqltabelle = "select * from DI_GEMDAT.TableColNames where tablename='" & m_Tabellenname.Replace("'", "''") & "'"

            Dim dt As DataTable = ds.RunQuery(sqltabelle)
            m_Logging = m_Logging & "SQL:" & sqltabelle & vbNewLine
            ' Without definition rows nothing is measured and the pass flag stays true. The import
            ' loop then skips the file for lacking definitions.
            If dt.Rows.Count > 0 Then


                Dim LineText = ""
                Dim Text2Zeile = ""
                Dim Text3Zeile = ""
                Dim Text4Zeile = ""
                Dim Text5Zeile = ""
                Dim Text6Zeile = ""
                Dim Text7Zeile = ""

                ' Reads at most seven lines and stops at the seventh, so large files cost only a
                ' few reads here.
                Using reader As StreamReader = New StreamReader(tFileImport)
                    Do While Not reader.EndOfStream
                        LineText = reader.ReadLine()

                        If counterZeilenEinlesen = 1 Then
                            Line1 = LineText
                        ElseIf counterZeilenEinlesen = 2 Then
                            Text2Zeile = LineText
                            Line2 = LineText
                        ElseIf counterZeilenEinlesen = 3 Then
                            Text3Zeile = LineText
                            Line3 = LineText

                        ElseIf counterZeilenEinlesen = 4 Then
                            Text4Zeile = LineText
                            Line4 = LineText

                        ElseIf counterZeilenEinlesen = 5 Then
                            Text5Zeile = LineText
                            Line5 = LineText
                        ElseIf counterZeilenEinlesen = 6 Then
                            Text6Zeile = LineText
                            Line6 = LineText
                        ElseIf counterZeilenEinlesen = 7 Then
                            Text7Zeile = LineText
                            Line7 = LineText
                            Exit Do
                        End If
                        counterZeilenEinlesen += 1
                    Loop
                End Using

                If Text2Zeile = String.Empty Then
                    Logging = Logging & "Kein Eintrag(leer) " & vbNewLine
                    m_FilePruefungBestanden = False
                    m_LeereZeilen = True
                ElseIf Text2Zeile.Contains("Es wurden keine Zeilen ausge") Then
                    Logging = Logging & "keine Zeilen im File" & vbNewLine

                    m_FilePruefungBestanden = False
                    weiterAnalysieren = False
                    m_LeereZeilen = True
                Else
                    Dim arr = Text3Zeile.ToString.Split("|")
                    Dim AnzahlSpalten = 0
                    Dim Index = 0
                    Dim SpaltenBreite = 0
                    For Each str As String In arr
                        If Not Index = 0 AndAlso Not Index = arr.Length - 1 Then
                            If str.Length > 0 Then
                                ' hier ist ein Eintrag für die Spalte
                                Dim colName = CStr(dt.Rows(counterIndexLaengeCol)("columnname"))
                                ' A repeated column name gets the running column position as a
                                ' suffix; for example, a second NAME found as column 4 becomes
                                ' NAME_4. More widths than definition rows make dt.Rows throw,
                                ' which fails the check.
                                If Not m_SpaltenLaenge.ContainsKey(colName) Then
                                    m_SpaltenLaenge.Add(colName, str.Length)
                                Else
                                    m_SpaltenLaenge.Add(colName & "_" & counterSpalten, str.Length)
                                End If
                                AnzahlSpalten += 1
                                counterSpalten += 1
                                SpaltenBreite = SpaltenBreite + str.Length + 1
                                counterIndexLaengeCol = counterIndexLaengeCol + 1
                            End If
                        End If
                        Index += 1
                    Next
                    Logging = Logging & "Breite der Spalten festgelegt(Teil 1)" & vbNewLine

                    m_AnzahlDerSpaltenErsteZeile = m_SpaltenLaenge.Count
                End If
                If weiterAnalysieren = True AndAlso Not Text5Zeile = String.Empty Then

                    ' A fifth line beginning with a dash is a second separator line, meaning each
                    ' record spans two physical lines. Here every non-empty piece counts,
                    ' including the first.
                    If Text5Zeile(0) = "-" Then
                        DoppelteUeberschriften = True
                        m_StartRowImportAT = 6
                        LineText = Text4Zeile
                        Dim arr = Text5Zeile.ToString.Split("|")
                        Dim Index = 0
                        Dim SpaltenBreite As Integer = 0
                        For Each str As String In arr
                            If str.Length > 0 Then
                                ' hier ist ein Eintrag für die Spalte
                                Dim colName = CStr(dt.Rows(counterIndexLaengeCol)("columnname"))
                                If Not m_SpaltenLaenge.ContainsKey(colName) Then
                                    m_SpaltenLaenge.Add(colName, str.Length)
                                Else
                                    m_SpaltenLaenge.Add(colName & "_" & counterSpalten, str.Length)
                                End If
                                Index += 1
                                counterSpalten += 1
                                SpaltenBreite = SpaltenBreite + str.Length + 1
                                counterIndexLaengeCol = counterIndexLaengeCol + 1

                            End If
                        Next
                        Logging = Logging & "Breite der Spalten festgelegt(Teil 2)" & vbNewLine

                        m_AnzahlDerSpaltenZweiteZeile = m_SpaltenLaenge.Count
                    End If

                    If Not Text7Zeile = String.Empty AndAlso Text7Zeile(0) = "-" Then
                        DreifacheUeberschriften = True
                        m_StartRowImportAT = 8
                        LineText = Text6Zeile
                        Dim arr = Text7Zeile.ToString.Split("|")
                        Dim Index = 0
                        Dim SpaltenBreite As Integer = 0
                        For Each str As String In arr
                            If str.Length > 0 Then
                                ' hier ist ein Eintrag für die Spalte
                                Dim colName = CStr(dt.Rows(counterIndexLaengeCol)("columnname"))
                                If Not m_SpaltenLaenge.ContainsKey(colName) Then
                                    m_SpaltenLaenge.Add(colName, str.Length)
                                Else
                                    m_SpaltenLaenge.Add(colName & "_" & counterSpalten, str.Length)
                                End If
                                Index += 1
                                counterSpalten += 1
                                SpaltenBreite = SpaltenBreite + str.Length + 1
                                counterIndexLaengeCol = counterIndexLaengeCol + 1
                            End If
                        Next
                        Logging = Logging & "Breite der Spalten festgelegt(Teil 3)" & vbNewLine

                    End If
                End If

            Else
                Logging = Logging & "Tabellenname (" & m_Tabellenname & ") ist in der Definitionstabelle nicht vorhanden" & vbNewLine
            End If
        Catch ex As Exception
            ' Widths already added stay in place and the file is marked as not passed. The error
            ' goes to LogHandler rather than into Logging.
            m_FilePruefungBestanden = False
            LogHandler.ShowError(GetType(Import_GEMDAT), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub


End Class
