Imports System.IO
Imports System.Text
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports CsvHelper
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.Interfaces
Imports PMRuntime

Partial Public Class DataImport
    Inherits Activity

    ''' <summary>
    ''' Copies one delimited text file into a freshly recreated DI table, creating one nvarchar row
    ''' per record. Every failure is logged here and not rethrown, so the caller continues with the
    ''' next step.
    ''' </summary>
    Private Sub BeginnFileToTable(ds As TORTERIO.XMLStructure.TORTERIODataSource, tFilenameImport As String, Tabellenname As String)

        Try
            If ImportPfad <> String.Empty Then
                If Directory.Exists(ImportPfad) Then
                    If File.Exists(tFilenameImport) Then

                        ' Hyphens become underscores and GetFileNameWithoutExtension removes any
                        ' directory and extension, so "Raum-Liste.csv" gives CSV_Raum_Liste.
                        Dim tTabellenname As String = "CSV_" & System.IO.Path.GetFileNameWithoutExtension(Tabellenname.ToString.Replace("-", "_"))
                        Dim tTabellennameMitSchema As String = "DI.CSV_" & System.IO.Path.GetFileNameWithoutExtension(Tabellenname.ToString.Replace("-", "_"))
                        ' A name with a space or a dot is bracketed, so that the statements on the table stay valid.
                        If tTabellenname.IndexOfAny(" .".ToCharArray()) >= 0 Then tTabellennameMitSchema = "DI.[" & tTabellenname.Replace("]", "]]") & "]"

                        ' File.Copy does not overwrite, so an existing backup with the same name
                        ' throws, and the import of this file is skipped through the Catch.
                        If Import_CreateBackup Then
                            Dim tPfadBackup As String = System.IO.Path.Combine(ImportPfad, "Backup")
                            If System.IO.Directory.Exists(tPfadBackup) = False Then
                                System.IO.Directory.CreateDirectory(tPfadBackup)
                            End If
                            System.IO.File.Copy(tFilenameImport, System.IO.Path.Combine(tPfadBackup, TORTERIO.BLL.FMCommon.ToX14Date(Now) & "_" & System.IO.Path.GetFileName(tFilenameImport)))
                            LogInfo("Backup erfolgreich erstellt (" & System.IO.Path.Combine(tPfadBackup, TORTERIO.BLL.FMCommon.ToX14Date(Now) & "_" & System.IO.Path.GetFileName(tFilenameImport)) & ")")
                        End If

                        Dim dc As New Dictionary(Of String, Integer)
                        Dim tEncoding As System.Text.Encoding
                        ' A non-empty setting is taken as an encoding name for GetEncoding. An
                        ' empty one falls back to Encoding.Default.
                        If Import_Encoding.ToString <> String.Empty Then
                            tEncoding = System.Text.Encoding.GetEncoding(Import_Encoding.ToString)
                        Else
                            tEncoding = System.Text.Encoding.Default
                        End If

                        ' CChar later keeps only the first character of this setting. An empty
                        ' setting turns quote handling off, so a delimiter inside quotes still
                        ' splits the field.
                        Dim tQuote As String = ""
                        If Import_TextQuote.ToString <> String.Empty Then
                            tQuote = Import_TextQuote
                        End If

                        Dim tSeparator As String = ";"
                        If Import_Delimiter.ToString <> String.Empty Then
                            tSeparator = Import_Delimiter
                        End If

                        'Import
                        Using sr As New StreamReader(tFilenameImport, tEncoding)
                        Dim _csv As New CsvReader(sr)
                        _csv.Configuration.HasHeaderRecord = True
                        _csv.Configuration.TrimOptions = CsvHelper.Configuration.TrimOptions.Trim
                        _csv.Configuration.Delimiter = tSeparator

                        If tQuote <> String.Empty Then
                            _csv.Configuration.Quote = CChar(tQuote)
                        Else
                            _csv.Configuration.IgnoreQuotes = True
                        End If

                        ' Read followed by ReadHeader consumes the first line as the header, so
                        ' the loop below sees only data records.
                        _csv.Read()
                        _csv.ReadHeader()

                        Dim tHead As String() = _csv.Context.HeaderRecord

                        Dim z As Integer = 1

                        ' Headers are stored lowercased and empty ones are skipped. Two headers
                        ' that differ only in case make Add throw, and then no table is created.
                        For Each t As String In tHead
                            If t.ToString <> String.Empty Then
                                dc.Add(t.ToLower, z)
                                z += 1
                            End If
                        Next

                        ' The table is dropped and recreated before any data row is read.
                        DropCreateTable(ds, tTabellenname, tTabellennameMitSchema, dc)

                        ''build query
                        Do While _csv.Read()

                            Dim dr As New TORTERIO.BLL.InsertUpateManager(ds, tTabellennameMitSchema)

                            ' Fields beyond the header count are ignored, and a short record
                            ' leaves its missing columns NULL. The character replacements match
                            ' those used for the column names in DropCreateTable.
                            For x As Integer = 0 To _csv.Context.HeaderRecord.Length - 1
                                If x < _csv.Context.Record.Length AndAlso _csv.Context.HeaderRecord(x).ToString <> String.Empty Then
                                    dr.AddDataParameter(_csv.Context.HeaderRecord(x).ToString.Replace(" ", "_").Replace("-", "_").Replace(".", "_").Replace("/", "_").Replace("\", "_"), _csv.Context.Record(x))
                                End If
                            Next

                            dr.PerformInsert()

                        Loop

                        End Using

                        LogInfo("In die Importtabelle wurden die Daten erfolgreich geschrieben")

                        ' This is reached only when every insert succeeded, because any exception
                        ' jumps to the Catch first.
                        If Import_DeleteCSVFileAfterImport Then
                            File.Delete(tFilenameImport)
                            LogInfo("Importfile gelöscht (" & tFilenameImport & ")")
                        End If

                    Else
                        LogInfo("File für Import nicht vorhanden (" & tFilenameImport & ")")
                    End If
                Else
                    LogInfo("Pfad existiert nicht  (" & ImportPfad & ")")
                End If
            Else
                LogInfo("Es wurde kein Pfad für den Import angegeben")
            End If
        Catch ex As Exception
            LogError("Fehler beim Einlesen des Files " & tFilenameImport & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The bare name is used for the sys.tables lookup, and that lookup matches tables in any
    ''' schema. The schema-qualified name is used in the DDL.
    ''' </summary>
    Private Sub DropCreateTable(ds As TORTERIODataSource, tTabellennameOhneSchema As String, tTabellenname As String, tColumnSpalte As Dictionary(Of String, Integer))

        Try
            Dim tStr As String = "Select * from sys.tables where tables.name = '" & tTabellennameOhneSchema.Replace("'", "''") & "'"
            Dim t As Data.DataTable = ds.RunQuery(tStr)

            If t.Rows.Count > 0 Then
                Dim d As String = "drop table " & tTabellenname
                ds.ExcecuteNonQuery(d)
                LogInfo("Importtabelle vorhanden(" & tTabellenname & ") --> wurde gelöscht")
            End If
            ' Every call appends the name, and DeleteImportTabellen later empties each listed
            ' table.
            m_ListCreateTables.Add(tTabellenname)
            ''Tabelle erstellen
            tStr = "create table " & tTabellenname & "("
            For Each z As String In tColumnSpalte.Keys
                tStr = tStr & vbNewLine & "[" & z.ToString.Replace(" ", "_").Replace("-", "_").Replace(".", "_").Replace("/", "_").Replace("\", "_").Replace("]", "]]") & "] nvarchar(2000) NULL,"
            Next
            ' Removes the comma after the last column definition.
            tStr = tStr.TrimEnd(","c)
            tStr = tStr & ")"

            ds.ExcecuteNonQuery(tStr)
            LogInfo("Importtabelle neu erstellt(" & tTabellenname & ")")
        Catch ex As Exception
            LogInfo("Fehler beim Erstellen der Tabelle" & vbNewLine & ex.Message)
            ' The rethrow makes BeginnFileToTable log the failure again and skip reading rows into
            ' a table that does not exist.
            Throw
        End Try

    End Sub

    Private Sub DeleteImportTabellen(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        Try
            Dim d As String = ""
            For Each z As String In m_ListCreateTables
                ' DELETE empties the tables but keeps their structure. The first failure stops the
                ' loop, and the remaining tables keep their rows.
                d = "delete from " & z
                ds.ExcecuteNonQuery(d)
                LogInfo("Importtabellen " & z & " gelöscht")
            Next
            LogInfo("Importtabellen gelöscht ENDE")
        Catch ex As Exception
            LogInfo("Fehler beim Löschen der Tabelle " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Every import step runs in a single transaction. Any exception rolls back all of them, and it
    ''' is logged instead of being rethrown.
    ''' </summary>
    Private Sub BeginDataImport(ds As TORTERIO.XMLStructure.TORTERIODataSource)

        Try
            LogInfo("Beginne Datenimport")

            ' Seconds are dropped, so 14:37:52 becomes 14:37:00. The imports pass this value as
            ' the import date to version lookups and cleanups.
            m_ImportDate = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)

            ds.BeginTransaction()

            ' The names come back as "DI.name", so each configured procedure setting must include
            ' the DI. prefix to match in procedures.Select.
            Dim dt As System.Data.DataTable = ds.RunQuery("select s.name + '.' + p.name as name from sys.procedures as p inner join sys.schemas as s on p.schema_id = s.schema_id where s.name = 'DI'")

            ImportCopyViewToTable(ds, dt)

            ImportPersonaldaten(ds, dt)
            ImportPersonaldatenZusatz(ds, dt)
            ImportRaumdatenZusatz(ds, dt)
            ImportFlaechenmgmt(ds, dt)

            ImportKostenstellenListe(ds, dt)
            ImportKostenstellen(ds, dt)
            ImportKostenstellenPersZuweisung(ds, dt)

            ImportAbteilungen(ds, dt)
            ImportDetailbelegung(ds, dt)
            ImportGrobbelegung(ds, dt)

            ImportParkplatzmgmt(ds, dt)
            ImportGrundstuecksdaten(ds, dt)
            ImportInventar(ds, dt)

            ImportFirma(ds, dt)
            ImportLiegenschaft(ds, dt)
            ImportObjekt(ds, dt)
            ImportPositionen(ds, dt)

            ds.CommitTransaction()
        Catch ex As Exception
            ds.RollbackTransaction()
            LogError("Fehler beim Datenimport.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Zero rows returns False, and the caller then skips all writes for that step.
    ''' </summary>
    Private Function CheckImportCount(FunctionName As String, dtImport As System.Data.DataTable) As Boolean
        If dtImport.Rows.Count = 0 Then
            LogInfo("Keine Importdaten vorhanden - " & FunctionName)
            Return False
        End If
        LogInfo(FunctionName & ": Anzahl Importzeilen: " & dtImport.Rows.Count)
        Return True
    End Function

End Class
