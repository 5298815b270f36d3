' Imports workforce, site and asset data into the facility tables, one routine per kind of data.
' Each routine follows the same pattern. It returns at once when its configured procedure name is
' empty. It logs and skips when that name is not in the procedures table. Otherwise it runs the
' procedure, and writes only if CheckImportCount accepts the result. The person and area routines
' stamp versions and cleanup with the shared m_ImportDate. After the row loop they hand that date
' to a cleanup call, so cleanup only happens once every imported row has been inserted or touched.
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.Activities.Rules
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.ComponentModel.Design.Serialization
Imports log4net
Imports System.Data.OleDb
Imports TORTERIO.PM.BasicActivities.DataImportExtended
Imports System.Linq
Imports TORTERIO.PM.BasicActivities.DataImportExtended.Logging


Partial Public Class DataImport
    Inherits Activity

#Region "Properties"
#End Region

#Region "ImportRoutinen"


    ''' <summary>
    ''' Matches each imported person against the existing assignments (SelectBelegpersBestand) by
    ''' personnel number, contract number and room. Unmatched rows are inserted and matched rows are
    ''' updated when something differs. CleanUpBelegpers then runs with the import date. Afterwards
    ''' each department's DSTNRK/DSTNRZK filter lists are extended with codes now used by its
    ''' people. Last, a room consistency check is logged.
    ''' </summary>
    Private Sub ImportDetailbelegung(ds As TORTERIODataSource, procedures As DataTable)
        Dim dt As DataTable
        Dim row As DataRow
        Dim rows As DataRow()
        Dim SelectedRow As DataRow
        Dim FMSRow As DataRow
        Dim feh As String

        ' An empty procedure name disables this import entirely, before even the start message is
        ' logged.
        If Import_Detailbelegung = String.Empty Then
            Exit Sub
        End If

        LogInfo("Beginne ImportDetailbelegung")

        ' The name is matched literally against the name column of the procedures table. A missing
        ' procedure is only logged, so nothing below runs, including the consistency check.
        If procedures.Select("name='" + Import_Detailbelegung + "'").Length > 0 Then

            dt = ds.ExcecuteProcedureQuery(Import_Detailbelegung)

            ' When CheckImportCount returns False, no person is inserted, updated or cleaned up,
            ' but the room consistency check after this block still runs.
            If CheckImportCount("ImportDetailbelegung", dt) Then


                ' The existing assignments are loaded once before the loop and never reloaded. Two
                ' import rows with the same person, contract and room therefore both find no match
                ' and both take the insert path.
                Dim vers As DataTable = SelectBelegpersBestand(ds)

                LogInfo("Detailbelegung(ImportTabelle) Anzahl Datensätze: " & dt.Rows.Count)
                LogInfo("Detailbelegung(Bestand) Anzahl Datensätze: " & vers.Rows.Count)

                'Aufruf des Raumtyp-Defaulteinträge. Diese sind für das Ändern von Räumen ungedingt notwendig.
                InsertDefaultRaumtyp(ds)

                For Each row In dt.Rows

                    Dim pnr As String = row.Item("PNR").ToString()
                    ' The import's RKV_ID is compared with the stored RAUM_ID, so a person whose
                    ' room changed finds no match here and is handled as a new assignment in the
                    ' new room.
                    rows = vers.Select("PNR='" & row.Item("PNR") & "' AND DVERNR='" & row.Item("DVERNR") & "' AND RAUM_ID='" & row.Item("RKV_ID") & "'")

                    If rows.Length = 0 Then

                        'Nicht Vorhanden
                        Dim abtID = SelectAbteilung(ds, row.Item("ABT_NAME").ToString(), Left(row.Item("RKV_ID"), 10))
                        ' Versions for detail assignments use kind 2 and only the first 10
                        ' characters of RKV_ID. Rooms whose keys share those 10 characters
                        ' therefore share one version per import date.
                        Dim verID As Integer = Version.SelectOrInsertVersion(ds, 2, Left(row.Item("RKV_ID"), 10), m_ImportDate)
                        Dim raumNr As Integer = 0
                        ' An explicit RAUMNR column in the import wins and is converted with CInt.
                        ' Otherwise the room number is looked up or allocated for this version and
                        ' RKV_ID.
                        If dt.Columns.Contains("RAUMNR") Then
                            raumNr = CInt(row.Item("RAUMNR"))
                        Else
                            raumNr = SelectNextOrExistingRaumNr(ds, verID, row.Item("RKV_ID"))
                        End If

                        Dim desk As Integer = 0
                        ' Desk precedence is a non-null Desksharing value, then a non-null DESK
                        ' value, then the next free desk in the chosen room. A column that exists
                        ' but holds DBNull falls through to the next option.
                        If dt.Columns.Contains("Desksharing") AndAlso (Not IsDBNull(row.Item("Desksharing"))) Then
                            desk = row.Item("Desksharing")
                        ElseIf dt.Columns.Contains("DESK") AndAlso (Not IsDBNull(row.Item("DESK"))) Then
                            desk = row.Item("DESK")
                        Else
                            desk = SelectNextDeskNr(ds, verID, raumNr)
                        End If

                        ' Without a department the person is logged as an error and not inserted.
                        ' Room and desk numbers may already have been determined above by then.
                        If Not abtID Is Nothing Then
                            LogInfo("Neue Person - " + RowToText(row))

                            InsertBelegpers(ds, verID, abtID, raumNr, desk, row)

                            ' When the import carries RKV_ID_AP, a workplace row is added with the
                            ' same version, room and desk as the person.
                            If dt.Columns.Contains("RKV_ID_AP") Then
                                InsertBelegpersAP(ds, verID, raumNr, desk, row)
                            End If

                        Else
                            LogError("Abteilung nicht gefunden. Person - " + RowToText(row), Nothing)
                        End If

                    Else
                        'Vorhanden
                        SelectedRow = rows(0)
                        ' Existing path: the person's FMS record is looked up from the stored
                        ' row's PNR and DVERNR. Both it and the department must be found, or the
                        ' row is only logged.
                        FMSRow = SelectFMSRow(ds, SelectedRow.Item("PNR"), SelectedRow.Item("DVERNR"))
                        Dim abtID = SelectAbteilung(ds, row.Item("ABT_NAME").ToString(), Left(row.Item("RKV_ID"), 10))
                        Dim verID As Integer = Version.SelectOrInsertVersion(ds, 2, Left(row.Item("RKV_ID"), 10), m_ImportDate)

                        ' The stored desk is kept as the fallback when the import supplies no
                        ' usable DESK value.
                        Dim desk As Object = rows(0).Item("DESK")

                        If Not FMSRow Is Nothing AndAlso Not abtID Is Nothing Then
                            If SelectedRow.Item("RAUM_ID") <> row.Item("RKV_ID") Then
                                Dim RaumNr = SelectNextOrExistingRaumNr(ds, verID, row.Item("RKV_ID"))
                                Dim DeskNr = SelectNextDeskNr(ds, verID, RaumNr)
                                LogInfo("Geänderte Person (Neuer Raum) - " + RowToText(row))
                                InsertBelegpers(ds, verID, abtID, RaumNr, DeskNr, row)
                            Else

                                'DESK NR
                                ' In Schreiben Büroplan wird auf diese Spalte bzgl des Pauschbetrag basiert. 
                                ' Desk darf nicht umgesetzt werden, wenn vom Kabinett auf Arbeitsplatz gewechselt wird
                                ' Es gibt 2 Fälle. Zuerst nicht Desk sharing, dann doch Desksharing
                                ' In beiden Fällen soll die Nummer aus der Detailbelegung, also row.Item("DESK") übernommen werden.
                                ' Es herrscht ein Konflikt zwischen Raumteilung und Desksharing, die jedoch vorher ausgeschlossen wurden.

                                Dim DeskNr As Integer
                                ' The imported DESK wins when present and not null. This keeps the
                                ' desk number from the detail assignment even when a person
                                ' switches between desk sharing and a fixed desk.
                                If dt.Columns.Contains("DESK") AndAlso (Not IsDBNull(row.Item("DESK"))) Then
                                    DeskNr = row.Item("DESK")
                                Else
                                    DeskNr = desk
                                End If

                                'geändert: abt id   'geändert: ident
                                If SelectedRow.Item("ABT_ID") <> abtID OrElse SelectedRow.Item("IDENT") <> FMSRow.Item("IDENT") OrElse Integer.Parse(SelectedRow.Item("DESK").ToString()) <> Integer.Parse(DeskNr) Then
                                    LogInfo("Geänderte Person - " + RowToText(row))


                                    UpdateBelegpers(ds, SelectedRow.Item("ROW_ID"), abtID, FMSRow, DeskNr)

                                    ' The room number is only needed for the optional workplace
                                    ' row, so it is resolved after the update and only in this
                                    ' changed case.
                                    Dim raumNr = SelectNextOrExistingRaumNr(ds, verID, row.Item("RKV_ID"))

                                    If dt.Columns.Contains("RKV_ID_AP") Then
                                        InsertBelegpersAP(ds, verID, raumNr, DeskNr, row)
                                    End If

                                End If
                            End If
                            ' Runs for every matched person whose FMS record and department were
                            ' found, whether or not anything changed.
                            UpdateCHDAT_DB(ds, SelectedRow.Item("ROW_ID"), SelectedRow.Item("ROW_ID_RAUM"))
                        Else
                            LogError("Abteilung/Person nicht gefunden. Person - " + RowToText(row), Nothing)
                        End If


                    End If
                Next

                ' Cleanup receives the same m_ImportDate that versions were stamped with. It runs
                ' only after every import row has been processed.
                CleanUpBelegpers(ds, m_ImportDate)


                'Abteilungsfelder auf übereinstimmung mit der Detailbelegung prüfen.
                Dim Abteilungen As DataTable = ds.RunQuery("SELECT * FROM T_FM_ABTEILUNG")
                ' Each row pairs a department ID with the DSTNRK and DSTNRZK codes of people
                ' assigned to it.
                Dim DSTNRs As DataTable = SelectDSTNRSFromBelegpers(ds)

                For Each row In DSTNRs.Rows

                    ' The filter is built by concatenating the numeric department ID. A department
                    ' ID without a row in T_FM_ABTEILUNG is skipped.
                    Dim rowsABT As DataRow() = Abteilungen.Select("ID=" & row("ABT_ID"))

                    If rowsABT.Length > 0 Then
                        ' Noch ein Z
                        If rowsABT(0).Item("FILTER_DSTNRK").ToString().Contains("'" & row("IPA_DSTNRK") & "'") = False Then
                            Dim FILTER_DSTNRK As String = rowsABT(0).Item("FILTER_DSTNRK").ToString()

                            FILTER_DSTNRK = FILTER_DSTNRK & ",'" & row("IPA_DSTNRK") & "'"
                            FILTER_DSTNRK = FILTER_DSTNRK.TrimStart(",")
                            UpdateAbteilungFilter(ds, rowsABT(0).Item("ID"), "FILTER_DSTNRK", FILTER_DSTNRK)
                            ' Writing the new list back into the in-memory row lets later rows for
                            ' the same department see the added code, so it is not appended twice.
                            rowsABT(0).Item("FILTER_DSTNRK") = FILTER_DSTNRK
                        End If
                        ' Noch ein ZK
                        If rowsABT(0).Item("FILTER_DSTNRZK").ToString().Contains("'" & row("IPA_DSTNRZK") & "'") = False Then
                            Dim FILTER_DSTNRZK As String = rowsABT(0).Item("FILTER_DSTNRZK").ToString()

                            FILTER_DSTNRZK = FILTER_DSTNRZK & ",'" & row("IPA_DSTNRZK") & "'"
                            FILTER_DSTNRZK = FILTER_DSTNRZK.TrimStart(",")
                            UpdateAbteilungFilter(ds, rowsABT(0).Item("ID"), "FILTER_DSTNRZK", FILTER_DSTNRZK)
                            rowsABT(0).Item("FILTER_DSTNRZK") = FILTER_DSTNRZK
                        End If

                    End If
                Next

            End If


            ' Lists people in versions marked as stock with a positive room number and apfrei = 0
            ' that have no room row for the same version and room number. Each one is only logged
            ' as an error and nothing is changed.
            LogInfo("Prüfe Detailbelegung Raumzuordnungskonsistenz")
            feh = "select db.* from T_FM_BELEGPERS as db" & vbCrLf
            feh = feh & "inner join t_fm_version as v on db.VERSION_ID=v.ID" & vbCrLf
            feh = feh & "left join T_FM_BELEGPERS_RAUM as dbr on db.VERSION_ID=dbr.VERSION_ID and db.RAUMNR = dbr.RAUMNR" & vbCrLf
            feh = feh & "where v.Bestand <> 0 And dbr.RAUMNR Is null and db.raumnr > 0 and db.apfrei=0" & vbCrLf
            dt = ds.RunQuery(feh)
            ' The result is checked for Nothing before its rows are read.
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each row In dt.Rows
                        LogError("Person ohne Raumzuweisung. - " & RowToText(row), Nothing)
                    Next
                End If
            End If
            LogInfo("Ende Detailbelegung Raumzuordnungskonsistenz")


        Else
            LogInfo("Stored Procedure für Detailbelegung ist nicht vorhanden. (" & Import_Detailbelegung & ")")
        End If

        LogInfo("Ende ImportDetailbelegung")

    End Sub


    ''' <summary>
    ''' Records which department occupies which area, one T_FM_BELEGFLAECHE row per RKV_ID,
    ''' department and version under ber_id 1. Versions use kind 1 and the first 6 characters of
    ''' RKV_ID. Existing rows are touched instead of duplicated, and CleanUpBelegFlaeche then runs
    ''' with the import date and kind 1.
    ''' </summary>
    Private Sub ImportGrobbelegung(ds As TORTERIODataSource, procedures As DataTable)
        Dim dt As DataTable
        Dim row As DataRow

        If Import_Grobbelegung = String.Empty Then
            Exit Sub
        End If

        LogInfo("Beginne ImportGrobbelegung")

        If procedures.Select("name='" + Import_Grobbelegung + "'").Length > 0 Then

            dt = ds.ExcecuteProcedureQuery(Import_Grobbelegung)
            If CheckImportCount("ImportGrobbelegung", dt) Then


                For Each row In dt.Rows

                    Dim abtID = SelectAbteilung(ds, row.Item("ABT_NAME"), Left(row.Item("RKV_ID"), 6))
                    Dim verID As Integer = Version.SelectOrInsertVersion(ds, 1, Left(row.Item("RKV_ID"), 6), m_ImportDate)

                    ' Rows whose department cannot be found are skipped without a log entry.
                    If Not abtID Is Nothing Then
                        ' Quotes in RKV_ID are doubled for the SQL literal. The department and
                        ' version IDs are inserted as plain numbers.
                        Dim check = ds.RunQuery("select * from T_FM_BELEGFLAECHE where ber_id=1 and RKV_ID='" & row("RKV_ID").ToString().Replace("'", "''") & "' AND BELEG_ID=" & abtID & " AND VERS_ID=" & verID)

                        If check.Rows.Count() = 0 Then
                            ' When no row exists yet for this RKV_ID, department and version, a
                            ' new area assignment is inserted.
                            InsertGrobbelegung(ds, abtID, verID, row.Item("RKV_ID"))
                        Else
                            'Vorhanden
                            UpdateCHDAT_BELFL(ds, check.Rows(0)("ROW_ID"))
                        End If

                    End If
                Next

                ' Cleanup runs once after the loop, so every row seen in this import has already
                ' been inserted or touched.
                CleanUpBelegFlaeche(ds, m_ImportDate, 1)

            End If

        Else
            LogInfo("Stored Procedure für Grobbelegung ist nicht vorhanden. (" & Import_Grobbelegung & ")")
        End If

        LogInfo("Ende ImportGrobbelegung")

    End Sub

    Private Sub ImportParkplatzmgmt(ds As TORTERIODataSource, procedures As DataTable)
        LogInfo("Beginne ImportParkplatzmgmt")

        LogInfo("Ende ImportParkplatzmgmt")
    End Sub

    ''' <summary>
    ''' Builds the land register hierarchy for each row: state, federal state, district,
    ''' municipality, cadastral municipality, then land register, plot and deposit number, and a
    ''' usage section. Each lookup receives the IDs of the levels above it, so the order of calls
    ''' matters. The land register ID is the cadastral municipality ID.
    ''' </summary>
    Private Sub ImportGrundstuecksdaten(ds As TORTERIODataSource, procedures As DataTable)
        Dim dt As DataTable

        If Import_Grundstueck = String.Empty Then
            Exit Sub
        End If

        LogInfo("Beginne ImportGrundstueckdaten")

        If procedures.Select("name='" + Import_Grundstueck + "'").Length > 0 Then

            dt = ds.ExcecuteProcedureQuery(Import_Grundstueck)

            If CheckImportCount("ImportGrundstuecksdaten", dt) Then

                For Each row As DataRow In dt.Rows

                    Dim staatID As Integer
                    Dim bundeslandID As Integer
                    Dim bezirkID As String
                    Dim gemeindeID As String
                    Dim katGemID As String
                    Dim gbID As String


                    ' Each step returns the ID the next step needs. The state feeds the federal
                    ' state, which feeds district, municipality and cadastral municipality.
                    staatID = AbfrageStaat(ds, row.Item("staat"))
                    bundeslandID = AbfrageBundesland(ds, staatID, row.Item("Bundesland"), row.Item("bundeslandnr"))
                    bezirkID = AbfrageBezirk(ds, bundeslandID, row.Item("bezirknr"), row.Item("bezirk"))
                    gemeindeID = AbfrageGemeinde(ds, bundeslandID, bezirkID, row.Item("gemeindenr"), row.Item("gemeinde"))
                    katGemID = AbfrageKatastralGemeinde(ds, bundeslandID, bezirkID, gemeindeID, row.Item("gnrkg").ToString(), row.Item("kgname").ToString())
                    gbID = katGemID
                    ' Called for every row, even when many rows share one cadastral municipality.
                    InsertGrundbuch(ds, katGemID, gbID, "", "")

                    ' A plot is identified by cadastral municipality, plot number (gnr) and
                    ' deposit number (ez). Only a new plot gets a plot and deposit record, with
                    ' street and house number joined by a space as its address.
                    If ExistsGST(ds, katGemID, row.Item("gnr"), row.Item("ez")) = False Then
                        InsertGST(ds, katGemID, row.Item("gnr"), row.Item("ez"), row.Item("strasse").ToString() + " " & row.Item("hnr"), "autom. Übernahme")
                        InsertEZ(ds, gbID, row.Item("ez"), "autom. Übernahme")

                        InsertGSTBenAbschn(ds, katGemID, row.Item("gnr"), row.Item("ez"), "00001", "", row.Item("abschnitt"), row.Item("fl"), "", "", katGemID)
                    Else
                        ' Known plots still get a usage section inserted, with the same arguments
                        ' as in the new-plot branch.
                        InsertGSTBenAbschn(ds, katGemID, row.Item("gnr"), row.Item("ez"), "00001", "", row.Item("abschnitt"), row.Item("fl"), "", "", katGemID)
                    End If

                Next

            End If


        Else
            LogInfo("Stored Procedure für Grundstücksdaten ist nicht vorhanden. (" & Import_Grundstueck & ")")
        End If

        LogInfo("Ende ImportGrundstueckdaten")

    End Sub

#End Region

    ''' <summary>
    ''' Writes one T_FM_BELEGKOSTEN_PERS row per import row, linking version, person and contract to
    ''' a cost centre with a percentage. Nothing is checked or deleted first, so running the import
    ''' twice inserts the rows twice.
    ''' </summary>
    Private Sub ImportKostenstellenPersZuweisung(ds As TORTERIODataSource, procedures As DataTable)
        Dim dt As DataTable

        If Import_KostenstellenPersZuweisung = String.Empty Then
            Exit Sub
        End If

        LogInfo("Beginn Import Kostenstellen zu Person")

        If procedures.Select("name='" + Import_KostenstellenPersZuweisung + "'").Length > 0 Then

            dt = ds.ExcecuteProcedureQuery(Import_KostenstellenPersZuweisung)

            If CheckImportCount("ImportKostenstellenPersZuweisung", dt) Then

                For Each row As DataRow In dt.Rows
                    ' A new manager per row keeps one row's parameters from carrying into the next
                    ' insert.
                    Dim iupVBK As New TORTERIO.BLL.InsertUpateManager(ds, "T_FM_BELEGKOSTEN_PERS")

                    iupVBK.AddDataParameter("vers_id", row.Item("vers_id"))
                    iupVBK.AddDataParameter("pnr", row.Item("pnr"))
                    iupVBK.AddDataParameter("dvernr", row.Item("dvernr"))
                    iupVBK.AddDataParameter("kosten_id", row.Item("id"))
                    iupVBK.AddDataParameter("prozent", row.Item("prozent"))
                    ' Creator and changer are both set to user ID 9999. Both timestamps come from
                    ' separate calls to Now.
                    iupVBK.AddDataParameter("cruid", 9999)
                    iupVBK.AddDataParameter("crdat", Now)
                    iupVBK.AddDataParameter("chuid", 9999)
                    iupVBK.AddDataParameter("chdat", Now)

                    iupVBK.PerformInsert()
                Next

            End If
        Else
            LogInfo("Stored Procedure für KostenstellenPers ist nicht vorhanden. (" & Import_KostenstellenPersZuweisung & ")")
        End If

        LogInfo("Ende Import KostenstellenPers")

    End Sub


    ''' <summary>
    ''' Replaces the whole t_um_inventar_sap table with the procedure's result. Every target column
    ''' is optional in the source and becomes DBNull when its column is absent. Bezeichnung_2 is
    ''' written by a separate update after each insert.
    ''' </summary>
    Private Sub ImportInventar(ds As TORTERIODataSource, procedures As DataTable)
        Dim dt As DataTable

        If Import_Inventar = String.Empty Then
            Exit Sub
        End If

        LogInfo("Beginne Import Inventardaten")

        If procedures.Select("name='" + Import_Inventar + "'").Length > 0 Then

            dt = ds.ExcecuteProcedureQuery(Import_Inventar)

            If CheckImportCount("ImportInventardaten", dt) Then

                'tabelle leeren
                LogInfo("Löschen aller Gegenstände aus der tabelle t_um_inventar_sap")
                ' The table is emptied only after CheckImportCount has accepted the result, so a
                ' rejected import leaves the previous data in place.
                ds.ExcecuteNonQuery("DELETE FROM t_um_inventar_sap")
                Dim sql As String

                For Each row As DataRow In dt.Rows
                    Dim insertManager As New TORTERIO.BLL.InsertUpateManager(ds, "T_UM_INVENTAR_SAP")
                    ' Each source column is checked per row; the check is repeated for every row
                    ' although the columns never change.
                    insertManager.AddDataParameter("Anlagennummer", If(dt.Columns.Contains("Anlagennummer"), row.Item("Anlagennummer"), DBNull.Value))
                    insertManager.AddDataParameter("anlagenunternummer", If(dt.Columns.Contains("anlagenunternummer"), row.Item("anlagenunternummer"), DBNull.Value))
                    insertManager.AddDataParameter("Kostenstelle", If(dt.Columns.Contains("Kostenstelle"), row.Item("Kostenstelle"), DBNull.Value))
                    insertManager.AddDataParameter("Standort", If(dt.Columns.Contains("Standort"), row.Item("Standort"), DBNull.Value))
                    insertManager.AddDataParameter("Anlagenklasse", If(dt.Columns.Contains("Anlagenklasse"), row.Item("Anlagenklasse"), DBNull.Value))
                    insertManager.AddDataParameter("Inventarnummer", If(dt.Columns.Contains("Inventarnummer"), row.Item("Inventarnummer"), DBNull.Value))
                    insertManager.AddDataParameter("Bezeichnung", If(dt.Columns.Contains("Bezeichnung"), row.Item("Bezeichnung"), DBNull.Value))
                    insertManager.AddDataParameter("Seriennummer", If(dt.Columns.Contains("Seriennummer"), row.Item("Seriennummer"), DBNull.Value))
                    insertManager.AddDataParameter("IXFMS_RKVID", If(dt.Columns.Contains("IXFMS_RKVID"), row.Item("IXFMS_RKVID"), DBNull.Value))
                    insertManager.AddDataParameter("Nummer", If(dt.Columns.Contains("Nummer"), row.Item("Nummer"), DBNull.Value))
                    insertManager.AddDataParameter("Aktivierungsdatum", If(dt.Columns.Contains("Aktivierungsdatum"), row.Item("Aktivierungsdatum"), DBNull.Value))
                    insertManager.AddDataParameter("Zuweisungsdatum", If(dt.Columns.Contains("Zuweisungsdatum"), row.Item("Zuweisungsdatum"), DBNull.Value))
                    insertManager.AddDataParameter("Anforderungsnummer", If(dt.Columns.Contains("Anforderungsnummer"), row.Item("Anforderungsnummer"), DBNull.Value))
                    insertManager.AddDataParameter("Hierarchiebereich", If(dt.Columns.Contains("Hierarchiebereich"), row.Item("Hierarchiebereich"), DBNull.Value))
                    insertManager.AddDataParameter("Org", If(dt.Columns.Contains("Org"), row.Item("Org"), DBNull.Value))
                    insertManager.AddDataParameter("AEND_AKostenstelle", If(dt.Columns.Contains("AEND_AKostenstelle"), row.Item("AEND_AKostenstelle"), DBNull.Value))
                    insertManager.AddDataParameter("Barcode", If(dt.Columns.Contains("Barcode"), row.Item("Barcode"), DBNull.Value))
                    insertManager.AddDataParameter("VonDAT", If(dt.Columns.Contains("VonDAT"), row.Item("VonDAT"), DBNull.Value))
                    insertManager.AddDataParameter("mac", If(dt.Columns.Contains("mac"), row.Item("mac"), DBNull.Value))
                    insertManager.AddDataParameter("typ", If(dt.Columns.Contains("typ"), row.Item("typ"), DBNull.Value))
                    '12.03.2018 awert rwert hinzugefügt.
                    insertManager.AddDataParameter("Awert", If(dt.Columns.Contains("awert"), row.Item("awert"), DBNull.Value))
                    insertManager.AddDataParameter("Rwert", If(dt.Columns.Contains("rwert"), row.Item("rwert"), DBNull.Value))

                    insertManager.PerformInsert()

                    ' The second description goes into a column named with a space through an
                    ' UPDATE matched on asset number and sub-number, with quotes doubled. Several
                    ' rows sharing both numbers all receive the last value.
                    If dt.Columns.Contains("Bezeichnung_2") Then
                        sql = "update t_um_inventar_sap set [bezeichnung 2] = '" & row.Item("bezeichnung_2").ToString().Replace("'", "''") & "'" & Chr(13) & Chr(10)
                        sql &= "where Anlagennummer='" & row.Item("Anlagennummer").ToString().Replace("'", "''") & "'" & Chr(13) & Chr(10)
                        sql &= "and Anlagenunternummer='" & row.Item("anlagenunternummer").ToString().Replace("'", "''") & "'" & Chr(13) & Chr(10)
                        ds.ExcecuteNonQuery(sql)
                    End If

                Next

            End If

        Else
            LogInfo("Stored Procedure für Inventardaten ist nicht vorhanden. (" & Import_Inventar & ")")
        End If


        LogInfo("Ende Import Inventardaten")

    End Sub

End Class
