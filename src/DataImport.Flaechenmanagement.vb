' Loads facility-management data from stored procedures into the database, with one method per
' data set, each a step of the DataImport activity. Each method first checks whether its
' configured procedure name is empty and skips the import if it is. It then looks that name up in
' the procedures table, runs the procedure only when it is listed, and processes rows only when
' CheckImportCount accepts the result. The area and cost allocation imports tag each row with a
' version from SelectOrInsertVersion, using m_ImportDate, and end with a clean-up call given that
' same date. ImportPositionen and the new cost-centre import hand their rows to other classes.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Partial Public Class DataImport
    Inherits Activity

#Region "Properties"

#End Region

#Region "Flächenmanagement"

#Region "Personenimport Zusatz"

    ''' <summary>
    ''' Writes KNAM into T_FMS_PERSON for the row whose pnr matches the result's PNR. Only
    ''' PerformUpdate is called, so this import changes persons through the update path and never
    ''' inserts them.
    ''' </summary>
    Private Sub ImportPersonaldatenZusatz(ds As TORTERIODataSource, procedures As DataTable)
        '''''''''''''''''''''''''''''''''''''''''''
        ' Importiere die Personaldaten Zusatz
        '''''''''''''''''''''''''''''''''
        If Import_PersonaldatenZusatz = String.Empty Then
        Else
            LogInfo("Beginne ImportPersonaldaten Zusatz")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_PersonaldatenZusatz & "'")

            ' The procedure runs only when its name appears in the name column of the procedures
            ' table. Otherwise a log line is written and the method ends without an exception.
            If rpi_proc.Length > 0 Then

                Dim table As DataTable = ds.ExcecuteProcedureQuery(Import_PersonaldatenZusatz)

                ' When CheckImportCount returns False, no row is written and the method goes
                ' straight to its closing log entry.
                If CheckImportCount("ImportPersonaldatenZusatz", table) Then

                    ' PNR and KNAM are both required. A missing column aborts the whole import
                    ' with an exception before any row is written.
                    For Each val As String In "PNR,KNAM".Split(","c)
                        If Not table.Columns.Contains(val) Then
                            Throw New InvalidOperationException("Personaldtenimport Zusatz - Zu wenig Daten angegeben, Feld: " & val & " fehlt.")
                        End If
                    Next


                    ''''''''''''''''''''''''''
                    ' Füge die Personaldaten ein
                    ''''''''''''''''''''''
                    For Each row As DataRow In table.Rows
                        ' A fresh manager is created for each row, so each update carries only
                        ' this row's KNAM value and PNR condition.
                        Dim imPerson As New InsertUpateManager(ds, "T_FMS_PERSON")

                        ' The Contains check is always true at this point, because KNAM was
                        ' enforced above. It only mirrors the pattern of the other mappings.
                        imPerson.AddDataParameter("KNAM", If(table.Columns.Contains("KNAM"), row.Item("KNAM"), DBNull.Value))
                        imPerson.AddWhereParameter("pnr", row.Item("PNR"))
                        imPerson.PerformUpdate()

                    Next
                End If
            Else
                ' A missing procedure is logged, not treated as an error, so the caller's
                ' remaining imports still run.
                LogInfo("Stored Procedure für Personenimport Zusatz ist nicht vorhanden. (" & Import_PersonaldatenZusatz & ")")
            End If

            LogInfo("Ende ImportPersonaldaten Zusatz")
        End If
    End Sub

#End Region

#Region "Raumdatenimport Zusatz"

    ''' <summary>
    ''' Adds one T_RAUM_ZUSATZ row per result row. Only RKV_ID is required; every other column is
    ''' optional and is written as DBNull when the procedure does not return it.
    ''' </summary>
    Private Sub ImportRaumdatenZusatz(ds As TORTERIODataSource, procedures As DataTable)
        '''''''''''''''''''''''''''''''''''''''''''
        ' Importiere die Raumdaten Zusatz
        '''''''''''''''''''''''''''''''''
        If Import_RaumdatenZusatz = String.Empty Then
        Else
            LogInfo("Beginne ImportRaumdaten Zusatz")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_RaumdatenZusatz & "'")

            If rpi_proc.Length > 0 Then

                Dim table As DataTable = ds.ExcecuteProcedureQuery(Import_RaumdatenZusatz)

                If CheckImportCount("ImportRaumdatenZusatz", table) Then
                    ' RKV_ID is the only mandatory column, checked once for the whole table before
                    ' any insert.
                    If Not table.Columns.Contains("RKV_ID") Then
                        Throw New InvalidOperationException("Raumdatenimport Zusatz - Zu wenig Daten angegeben, Feld 'RKV_ID' fehlt.")
                    End If


                    ''''''''''''''''''''''''''
                    ' Füge die Raumdaten ein
                    ''''''''''''''''''''''
                    For Each row As DataRow In table.Rows
                        Dim imRaum As New InsertUpateManager(ds, "T_RAUM_ZUSATZ")

                        ' Each optional column falls back to DBNull.Value. For example, a result
                        ' holding only RKV_ID and Raumnr produces inserts in which the other
                        ' fourteen of the sixteen fields are null.
                        imRaum.AddDataParameter("RKV_ID", If(table.Columns.Contains("RKV_ID"), row.Item("RKV_ID"), DBNull.Value))
                        imRaum.AddDataParameter("Lieg", If(table.Columns.Contains("Lieg"), row.Item("Lieg"), DBNull.Value))
                        imRaum.AddDataParameter("Geschoss", If(table.Columns.Contains("Geschoss"), row.Item("Geschoss"), DBNull.Value))
                        imRaum.AddDataParameter("GesId", If(table.Columns.Contains("GesId"), row.Item("GesId"), DBNull.Value))
                        imRaum.AddDataParameter("Raumnr", If(table.Columns.Contains("Raumnr"), row.Item("Raumnr"), DBNull.Value))
                        imRaum.AddDataParameter("BodenBelag2", If(table.Columns.Contains("BodenBelag2"), row.Item("BodenBelag2"), DBNull.Value))
                        imRaum.AddDataParameter("BodenBelag3", If(table.Columns.Contains("BodenBelag3"), row.Item("BodenBelag3"), DBNull.Value))
                        imRaum.AddDataParameter("Wandbeschichtung1", If(table.Columns.Contains("Wandbeschichtung1"), row.Item("Wandbeschichtung1"), DBNull.Value))
                        imRaum.AddDataParameter("Wandbeschichtung2", If(table.Columns.Contains("Wandbeschichtung2"), row.Item("Wandbeschichtung2"), DBNull.Value))
                        imRaum.AddDataParameter("Wandbeschichtung3", If(table.Columns.Contains("Wandbeschichtung3"), row.Item("Wandbeschichtung3"), DBNull.Value))
                        imRaum.AddDataParameter("ObflRohdecke1", If(table.Columns.Contains("ObflRohdecke1"), row.Item("ObflRohdecke1"), DBNull.Value))
                        imRaum.AddDataParameter("ObflRohdecke2", If(table.Columns.Contains("ObflRohdecke2"), row.Item("ObflRohdecke2"), DBNull.Value))
                        imRaum.AddDataParameter("RohdeckeHoehe", If(table.Columns.Contains("RohdeckeHoehe"), row.Item("RohdeckeHoehe"), DBNull.Value))
                        imRaum.AddDataParameter("ObflAbgehDecke1", If(table.Columns.Contains("ObflAbgehDecke1"), row.Item("ObflAbgehDecke1"), DBNull.Value))
                        imRaum.AddDataParameter("ObflAbgehDecke2", If(table.Columns.Contains("ObflAbgehDecke2"), row.Item("ObflAbgehDecke2"), DBNull.Value))
                        imRaum.AddDataParameter("AbgehDeckeHoehe", If(table.Columns.Contains("AbgehDeckeHoehe"), row.Item("AbgehDeckeHoehe"), DBNull.Value))

                        ' No lookup precedes the insert, so every result row becomes a new
                        ' T_RAUM_ZUSATZ row on each run.
                        imRaum.PerformInsert()

                    Next
                End If
            Else
                LogInfo("Stored Procedure für Raumdatenimport Zusatz ist nicht vorhanden. (" & Import_RaumdatenZusatz & ")")
            End If

            LogInfo("Ende ImportRaumdaten Zusatz")
        End If
    End Sub

#End Region


#Region "Immobilienstammdaten"

    ''' <summary>
    ''' Runs the configured positions procedure and passes the whole table to
    ''' PositionenImport.StartImportPositionen, with LogError as the callback. Unlike the other
    ''' methods here, it writes no log line when the procedure is missing and none at the end.
    ''' </summary>
    Private Sub ImportPositionen(ds As TORTERIODataSource, procedures As DataTable)
        If Me.Import_Positionen = String.Empty Then
        Else
            LogInfo("Beginne ImportPositionen")

            Dim rpi_proc = procedures.Select("name='" & Me.Import_Positionen & "'")

            If rpi_proc.Length > 0 Then

                Dim positionen As DataTable = ds.ExcecuteProcedureQuery(Me.Import_Positionen)

                If Me.CheckImportCount("ImportPositionen", positionen) Then
                    PositionenImport.StartImportPositionen(ds, AddressOf LogError, positionen)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maintains T_FM_BELEGFLAECHE rows with ber_id 3. Each result row is matched on RKV_ID, usage
    ''' id and version; it is inserted when absent, and otherwise its ROW_ID is passed to
    ''' UpdateCHDAT_BELFL. After the loop, CleanUpBelegFlaeche runs with m_ImportDate and 3.
    ''' </summary>
    Private Sub ImportFlaechenmgmt(ds As TORTERIODataSource, procedures As DataTable)
        '''''''''''''''''''''''''''''''''''''''''''
        ' Importiert den Flächenmanagement Flächen Belegungen
        ''''''''''''''''''''''''''''''''''
        If Import_FlaechenMgmt = String.Empty Then
        Else
            LogInfo("Beginne ImportFlaechenmgmt")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_FlaechenMgmt & "'")

            If rpi_proc.Length > 0 Then

                Dim dataTable As DataTable = ds.ExcecuteProcedureQuery(Import_FlaechenMgmt)


                If CheckImportCount("ImportFlaechenmgmt", dataTable) Then
                    ''''''''''''''''''''''''''''
                    ' AKTUALISIEREN VON DATEN
                    ''''''''''''''''''''''''''''''''''
                    For Each row As DataRow In dataTable.Rows
                        ' The version is chosen per row from the first six characters of RKV_ID
                        ' and m_ImportDate, so rows sharing that prefix share a version. Left
                        ' returns a shorter RKV_ID whole.
                        Dim versId = DataImportExtended.Version.SelectOrInsertVersion(ds, 3, Left(CStr(row.Item("RKV_ID")), 6), m_ImportDate)


                        ''''''''''''''''''''''''''''''''
                        ' Neue Flächenbelegungen einfügen, wenn nicht vorhanden
                        ' nur wenn es sich um eine Flächenart handelt
                        ''''''''''''''''''''''''''

                        Dim FLNutzId As String = "0"
                        ' FLNUTZ_TEXT is preferred when present. Its dots are removed and it is
                        ' cut at the first space; for example, "1.2 Büro" becomes "12 Büro" and
                        ' then "12".
                        If dataTable.Columns.Contains("FLNUTZ_TEXT") Then
                            FLNutzId = row.Item("FLNUTZ_TEXT").ToString().Replace(".", "")
                            If FLNutzId.Contains(" ") Then FLNutzId = FLNutzId.Substring(0, FLNutzId.IndexOf(" ")).Trim()
                        ElseIf dataTable.Columns.Contains("FLNUTZ_ID") Then
                            ' FLNUTZ_ID is used only when there is no FLNUTZ_TEXT column. If
                            ' neither column exists, the import stops with an exception on the
                            ' first row.
                            FLNutzId = CStr(row.Item("FLNUTZ_ID"))
                        Else
                            Throw New InvalidOperationException("keine gültige Flächennutzungsspalte gefunden.")
                        End If

                        ' Single quotes in RKV_ID are doubled for the SQL literal. The usage id
                        ' goes through CInt, which throws when the text left after trimming is not
                        ' numeric.
                        Dim rasB = ds.RunQuery("select * from T_FM_BELEGFLAECHE where ber_id=3 and RKV_ID='" & row.Item("RKV_ID").ToString().Replace("'", "''") & "' AND BELEG_ID=" & CInt(FLNutzId) & " AND VERS_ID=" & versId)

                        ' With no match a new allocation is inserted; otherwise only the first
                        ' matching row is passed on.
                        If rasB.Rows.Count = 0 Then
                            InsertFlaechenmgmt(ds, CInt(FLNutzId), versId, CStr(row.Item("RKV_ID")))
                        Else
                            UpdateCHDAT_BELFL(ds, rasB.Rows(0).Item("ROW_ID"))
                        End If
                    Next

                    '''''''''''''''''''''''''''''''''''''''''
                    ' Lösche BelegDaten
                    ''''''''''''''''''''''''''''
                    CleanUpBelegFlaeche(ds, m_ImportDate, 3)
                End If

            Else
                LogInfo("Stored Procedure für Flächenmanagement ist nicht vorhanden. (" & Import_FlaechenMgmt & ")")
            End If

            LogInfo("Ende ImportFlaechenmgmt")
        End If
    End Sub

    ''' <summary>
    ''' ImportUseNewKostenstellenImport selects between the extended cost-centre import and the
    ''' older path below. The extended import also receives this activity.
    ''' </summary>
    Private Sub ImportKostenstellenListe(ds As TORTERIODataSource, procedures As DataTable)

        If ImportUseNewKostenstellenImport Then
            DataImportExtended.KostenstellenImport.ImportKostenstellen(ds, procedures, Me)
        Else
            ImportKostenstellenListe_Old(ds, procedures)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds T_KOSTEN. Every row is deleted first, then each result row is inserted unless its
    ''' ID is found in the table snapshot read after the delete.
    ''' </summary>
    Private Sub ImportKostenstellenListe_Old(ds As TORTERIODataSource, procedures As DataTable)
        If Import_KostenstellenMgmtListe = String.Empty Then
        Else
            LogInfo("Beginne ImportKostenstellen Liste")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_KostenstellenMgmtListe & "'")

            If rpi_proc.Length > 0 Then

                Dim dataTable As DataTable = ds.ExcecuteProcedureQuery(Import_KostenstellenMgmtListe)

                If CheckImportCount("ImportKostenstellenListe", dataTable) Then

                    ''''''''''''''''''''''''''
                    ' Löschen aller Kostenstellen
                    ''''''''''''''''''''
                    ds.ExcecuteNonQuery("delete from t_kosten")

                    ' The snapshot is taken after the delete and is not refreshed inside the loop.
                    ' As a result, an ID repeated within the result is inserted once per
                    ' occurrence.
                    Dim rasB = ds.RunQuery("select * from T_KOSTEN")


                    ''''''''''''''''''''''''''
                    ' Füge die Kostenstellen ein
                    ''''''''''''''''''''''
                    For Each row As DataRow In dataTable.Rows

                        ' The ID is compared as text inside a DataTable.Select filter built from
                        ' the row's ToString value.
                        If rasB.Select("ID='" & row.Item("ID").ToString & "'").Length = 0 Then
                            InsertKostenstelle(ds, row)
                        End If

                    Next
                End If
            Else
                LogInfo("Stored Procedure für Kostenstellenliste ist nicht vorhanden. (" & Import_KostenstellenMgmtListe & ")")
            End If

            LogInfo("Ende ImportKostenstellen Liste")
        End If
    End Sub

    ''' <summary>
    ''' Maintains T_FM_BELEGKOSTEN rows for versions with BER_ID 4. The method first deletes the
    ''' existing allocations of every room in the result, then inserts the result rows with their
    ''' versions, and finally runs CleanUpBelegKosten with m_ImportDate and 4.
    ''' </summary>
    Private Sub ImportKostenstellen(ds As TORTERIODataSource, procedures As DataTable)
        '''''''''''''''''''''''''''''''''''''''''''
        ' Importiert den Kostenstellenmanagement Flächen Belegungen
        ''''''''''''''''''''''''''''''''''
        If Import_KostenstellenMgmt = String.Empty Then
        Else
            LogInfo("Beginne ImportKostenstellen")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_KostenstellenMgmt & "'")

            If rpi_proc.Length > 0 Then

                Dim dataTable As DataTable = ds.ExcecuteProcedureQuery(Import_KostenstellenMgmt)


                If CheckImportCount("ImportKostenstellen", dataTable) Then

                    ''''''''''''''''''''''''''
                    ' Löschen der Kostenbelegungen
                    ''''''''''''''''''''
                    For Each row As DataRow In dataTable.Rows
                        ' The delete is limited to versions with BER_ID 4 and nonzero Bestand for
                        ' this RKV_ID. A room that appears in several rows is deleted once per
                        ' row, which removes nothing extra after the first time.
                        Dim clearQue As String = "delete from T_FM_BELEGKOSTEN " _
                         & " where VERS_ID in (select id from T_FM_VERSION where BER_ID = 4 and Bestand <> 0)" & vbNewLine
                        clearQue &= " and rkv_id='" & row.Item("rkv_id").ToString().Replace("'", "''") & "'" & vbNewLine
                        ds.ExcecuteNonQuery(clearQue)
                    Next


                    Dim kostenB = ds.RunQuery("select * from T_FM_BELEGKOSTEN where VERS_ID in (select id from T_FM_VERSION where BER_ID = 4 and Bestand <> 0)")


                    ''''''''''''''''''''
                    ' Mappen der einzelnen Datensätze auf T_FM_BELEGKOSTEN
                    ''''''''''''''''''''''''''''''''
                    For Each row As DataRow In dataTable.Rows

                        ' As in the area import, the version comes from the first six characters
                        ' of RKV_ID and the import date.
                        Dim versId = DataImportExtended.Version.SelectOrInsertVersion(ds, 4, Left(CStr(row.Item("RKV_ID")), 6), m_ImportDate)


                        ' A match requires the same RKV_ID, KOSTEN_ID, PROZENT and version.
                        ' PROZENT is concatenated as its text form, while the string values have
                        ' their quotes doubled.
                        Dim rasB = ds.RunQuery("select * from T_FM_BELEGKOSTEN where RKV_ID='" & row.Item("RKV_ID").ToString().Replace("'", "''") & "' AND KOSTEN_ID='" & row.Item("KOSTEN_ID").ToString().Replace("'", "''") & "' AND PROZENT=" & row.Item("PROZENT") & " AND VERS_ID=" & versId)

                        ' CInt rounds a fractional PROZENT for the insert; for example, 33.5
                        ' becomes 34, while the lookup above used the unrounded value.
                        If rasB.Rows.Count = 0 Then
                            InsertKostenmgmt(ds, CStr(row.Item("KOSTEN_ID")), CInt(row.Item("PROZENT")), versId, CStr(row.Item("RKV_ID")))
                        Else
                            ' A hit is logged as a duplicate cost centre together with the row's
                            ' text. The existing row's ID is then passed to UpdateCHDAT_Kosten
                            ' instead of a second insert being made.
                            LogError("Doppelte Kostenstelle - " & DataImportExtended.Logging.RowToText(row), Nothing)
                            UpdateCHDAT_Kosten(ds, rasB.Rows(0).Item("ID"))
                        End If
                    Next

                    '''''''''''''''''''''''''''''
                    ' Löschen von alten Daten
                    '''''''''''''''''''''''''''''''
                    CleanUpBelegKosten(ds, m_ImportDate, 4)
                End If
            Else
                LogInfo("Stored Procedure für Kostenstellen ist nicht vorhanden. (" & Import_KostenstellenMgmt & ")")
            End If

            LogInfo("Ende ImportKostenstellen")
        End If
    End Sub

    ''' <summary>
    ''' Adds departments to T_FM_ABTEILUNG when the NAME and RKV_ID pair is not yet present.
    ''' Existing departments are never updated or removed.
    ''' </summary>
    Private Sub ImportAbteilungen(ds As TORTERIODataSource, procedures As DataTable)
        '''''''''''''''''''''''''''''''''''''''''''
        ' Importiert die Abteilungen für Buildmanager
        '''''''''''''''''''''''''''''''''

        If Import_Abteilungen = String.Empty Then
        Else
            LogInfo("Beginne ImportAbteilungen")
            ''''''''''''''''''''
            ' Hole die Daten aus der Prozedur
            ''''''''''''''''''
            Dim rpi_proc = procedures.Select("name='" & Import_Abteilungen & "'")

            If rpi_proc.Length > 0 Then

                Dim table As DataTable = ds.ExcecuteProcedureQuery(Import_Abteilungen)

                If CheckImportCount("ImportAbteilungen", table) Then

                    ' The table is read once, before the loop, and not refreshed. So a NAME and
                    ' RKV_ID pair repeated within the result is inserted once per occurrence.
                    Dim rasO As DataTable = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG")

                    For Each row As DataRow In table.Rows
                        ' Quotes in both values are doubled so the DataTable.Select filter stays
                        ' valid for names containing an apostrophe.
                        If rasO.Select("NAME='" & row.Item("NAME").ToString().Replace("'", "''") & "' AND RKV_ID='" & row.Item("RKV_ID").ToString().Replace("'", "''") & "'").Length = 0 Then
                            InsertAbteilung(ds, row)
                            LogInfo("New Abteilung - " & DataImportExtended.Logging.RowToText(row))
                        End If
                    Next
                End If
            Else
                LogInfo("Stored Procedure für Abteilungen ist nicht vorhanden. (" & Import_Abteilungen & ")")
            End If

            LogInfo("Ende ImportAbteilungen")
        End If
    End Sub

#End Region

#End Region

End Class
