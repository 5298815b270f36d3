' Imports personnel records from a configured stored procedure into T_FMS_PERSON,
' T_FMS_PERSON_EXTENDED and T_telvz_vwMitarbeiterErw, as part of the DataImport workflow activity.
' ImportPersonaldaten runs the procedure, checks the required columns, and adds computed default
' columns to the result. It then takes one of two paths. When the source has no FromSystem column,
' every row is deleted and re-inserted, and persons missing from the import are marked as left
' through an empty VONDAT marker. When the source has a FromSystem column, rows are inserted or
' updated column by column, and persons already held with a null FromSystem are skipped. In that
' case, persons missing from the import are marked as left through a table-valued parameter.
' ToSqlLiteral quotes values that are built into SQL text, and m_ImportDate supplies every date
' the import writes.
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports System.Workflow.Activities
Imports System.Workflow.Activities.Rules
Imports TORTERIO.PM.BLL
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports log4net
Imports Ionic.Zip
Imports System.Data.SqlClient
Imports Renci.SshNet
Imports CsvHelper
Imports System.Workflow.Runtime.Tracking
Imports System.Net.Mime.MediaTypeNames
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit

Partial Public Class DataImport
    Inherits System.Workflow.ComponentModel.Activity

#Region "Personaldaten"
    ''' <summary>
    ''' Does nothing unless Import_Personaldaten holds a procedure name. The procedure runs only
    ''' when that name appears in the name column of procedures; otherwise only a log line is
    ''' written.
    ''' </summary>
    Private Sub ImportPersonaldaten(ds As TORTERIODataSource, procedures As DataTable)
        If Import_Personaldaten <> String.Empty Then
            LogInfo("Beginne ImportPersonaldaten")
            If procedures.Select("name='" + Import_Personaldaten + "'").Length > 0 Then
                Dim tblPersonal As DataTable = ds.ExcecuteProcedureQuery(Import_Personaldaten)
                ' When CheckImportCount returns False, no table is touched and the Else branch
                ' only logs that the procedure returned no data.
                If CheckImportCount("ImportPersonaldaten", tblPersonal) Then
                    'Check notwendige Felder
                    Dim must As [String]() = "PNR,FNAM,VNAM,DSTNRK".Split(",")
                    For Each feld As [String] In must
                        If Not tblPersonal.Columns.Contains(feld) Then
                            Throw New InvalidOperationException("Personaldtenimport - Zu wenig Daten angegeben, Feld: " & feld & " fehlt.")
                        End If
                    Next
                    ' Collects each distinct non-null PersType of the source rows. These define
                    ' which persons the later VONDAT and AUSDAT updates may touch.
                    Dim personTypen As New List(Of String)

                    ' Without a PersType column or any non-null PersType value, the IN (...) lists
                    ' below use the bare literal 10. This matches the PersType 10 written for rows
                    ' without that column.
                    Dim strPersType As String = "10"
                    If tblPersonal.Columns.Contains("PersType") Then
                        For Each r As DataRow In tblPersonal.Rows
                            If Not IsDBNull(r("PersType")) Then
                                If Not personTypen.Contains(r("PersType")) Then
                                    personTypen.Add(r("PersType"))
                                End If
                            End If
                        Next
                    End If
                    ' Builds a quoted, comma-separated list for SQL IN clauses. For example,
                    ' values 10 and 20 become '10','20'.
                    If personTypen.Count > 0 Then
                        Dim quotedTypen As New List(Of String)
                        For Each t As String In personTypen
                            quotedTypen.Add(ToSqlLiteral(t))
                        Next
                        strPersType = Join(quotedTypen.ToArray, ",")
                    End If

                    'Defaultwerte vergeben, wenn noch nicht vorhanden
                    If Not tblPersonal.Columns.Contains("DVERNR") Then
                        tblPersonal.Columns.Add("DVERNR", GetType(String), "'1'")
                    End If
                    If Not tblPersonal.Columns.Contains("ATITK") Then
                        tblPersonal.Columns.Add("ATITK", GetType(String), "''")
                    End If

                    If Not tblPersonal.Columns.Contains("IDENT") Then
                        ' IDENT is computed from whatever expression Import_IdentExpression holds,
                        ' evaluated per row against the other columns.
                        tblPersonal.Columns.Add("IDENT", GetType(String), Import_IdentExpression)
                    End If

                    ' DSTNRZK must be added before ORGBEZ and ORGBEZZ, because their expressions
                    ' read DSTNRZK. Without it, adding those columns would fail on an unknown
                    ' column name.
                    If Not tblPersonal.Columns.Contains("DSTNRZK") Then
                        tblPersonal.Columns.Add("DSTNRZK", GetType(String), "DSTNRK")
                    End If
                    If Not tblPersonal.Columns.Contains("ORGBEZ") Then
                        tblPersonal.Columns.Add("ORGBEZ", GetType(String), "DSTNRZK")
                    End If
                    If Not tblPersonal.Columns.Contains("ORGBEZZ") Then
                        tblPersonal.Columns.Add("ORGBEZZ", GetType(String), "DSTNRZK")
                    End If

                    ' Full-replace path. VONDAT is first emptied for all persons of the imported
                    ' types. Persons that are not re-inserted below keep that empty marker and are
                    ' later marked as left. The insert sets no VONDAT, so only untouched rows are
                    ' certain to still hold ''.
                    If Not tblPersonal.Columns.Contains("FromSystem") Then
                        ds.ExcecuteNonQuery("UPDATE T_FMS_PERSON SET VONDAT='' WHERE PERSTYPE in (" & strPersType & ")")
                        For Each r As DataRow In tblPersonal.Rows
                            'nur wenn dieses Feld nicht vorhanden ist, noch prüfen, ob anderes System gebunden
                            Dim pnr As String = ""
                            ' DataTable column lookups ignore case, so "pnr" finds the required
                            ' PNR column. The pnrextern branch is reached only when PNR is null in
                            ' this row.
                            If tblPersonal.Columns.Contains("pnr") AndAlso Not IsDBNull(r("PNR")) Then
                                pnr = r("pnr").ToString
                            ElseIf tblPersonal.Columns.Contains("pnrextern") AndAlso Not IsDBNull(r("pnrextern")) Then
                                ' Looks up an existing person by external number and pads the
                                ' result to seven digits, for example 4711 becomes 0004711.
                                ' Writing it back into the row makes the deletes below use the
                                ' same number.
                                Dim checkpnr = ds.GetValue("select pnr from t_fms_person where pnrextern = @pnrextern", ds.GetNewParameter("@pnrextern", r("pnrextern")))
                                If checkpnr IsNot Nothing AndAlso Not IsDBNull(checkpnr) Then
                                    pnr = Right("0000000" + checkpnr.ToString, 7)
                                    r("pnr") = pnr
                                Else
                                    ' With no match, pnr temporarily holds the external number.
                                    ' The row's PNR stays null, so the next block assigns a new
                                    ' number and overwrites pnr.
                                    pnr = r("pnrextern").ToString
                                End If
                            Else
                                pnr = r("pnr").ToString
                            End If
                            If IsDBNull(r("pnr")) Then
                                ' Takes the highest PersType 10 number at or above
                                ' Import_PersonaldatenStartPNR, plus one. If there is none, it
                                ' takes the start number plus one. For example, with start 900000
                                ' and highest 900005 the result is 900006, stored as 0900006; with
                                ' no such person it is 900001.
                                Dim sqlqry = "  select isnull(max(pnr) + 1,@extstartpnr+1) as nextpnr from T_FMS_Person where PersType = 10 and pnr >= @extstartpnr"

                                Dim maxDt = ds.RunQuery(sqlqry, ds.GetNewParameter("@extstartpnr", Import_PersonaldatenStartPNR))


                                If maxDt.Rows.Count > 0 Then
                                    ' Right(..., 7) left-pads with zeros to seven characters and
                                    ' keeps only the last seven. For example, 123 gives 0000123
                                    ' and 12345678 gives 2345678.
                                    pnr = Right("0000000" & maxDt.Rows(0)("nextpnr"), 7)
                                    r("pnr") = pnr
                                End If

                            End If
                            ' Deleting the person and extended rows with the same padded PNR and
                            ' DVERNR first makes the following inserts act as a replacement rather
                            ' than adding duplicates.
                            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON WHERE PNR=" & ToSqlLiteral(Right("0000000" & r("PNR"), 7)) & " AND DVERNR=" & ToSqlLiteral(r("DVERNR")))
                            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON_EXTENDED WHERE PNR=" & ToSqlLiteral(Right("0000000" & r("PNR"), 7)) & " AND DVERNR=" & ToSqlLiteral(r("DVERNR")))

                            ' Each AddDataParameter call pairs a column with a value, and
                            ' PerformInsert then writes the row. Optional source columns that are
                            ' absent are written as DBNull.
                            Dim man As New InsertUpateManager(ds, "T_FMS_PERSON")
                            ' PNR is a required column, so this always writes the resolved,
                            ' seven-digit pnr rather than DBNull.
                            man.AddDataParameter("PNR", If(Not tblPersonal.Columns.Contains("PNR"), DBNull.Value, Right("0000000" & pnr, 7)))
                            man.AddDataParameter("DVERNR", If(tblPersonal.Columns.Contains("DVERNR"), r("DVERNR"), DBNull.Value))
                            man.AddDataParameter("IDENT", If(tblPersonal.Columns.Contains("IDENT"), r("IDENT"), DBNull.Value))
                            man.AddDataParameter("FNAM", If(tblPersonal.Columns.Contains("FNAM"), r("FNAM"), DBNull.Value))
                            man.AddDataParameter("VNAM", If(tblPersonal.Columns.Contains("VNAM"), r("VNAM"), DBNull.Value))
                            man.AddDataParameter("DSTNR", If(tblPersonal.Columns.Contains("DSTNR"), r("DSTNR"), DBNull.Value))
                            man.AddDataParameter("DSTNRK", If(tblPersonal.Columns.Contains("DSTNRK"), r("DSTNRK"), DBNull.Value))
                            man.AddDataParameter("AKGRK", If(tblPersonal.Columns.Contains("AKGRK"), r("AKGRK"), DBNull.Value))
                            man.AddDataParameter("AKGRL", If(tblPersonal.Columns.Contains("AKGRL"), r("AKGRL"), DBNull.Value))
                            man.AddDataParameter("ATITK", If(tblPersonal.Columns.Contains("ATITK"), r("ATITK"), DBNull.Value))
                            man.AddDataParameter("ATITL", If(tblPersonal.Columns.Contains("ATITL"), r("ATITL"), DBNull.Value))
                            man.AddDataParameter("GEBDAT", If(tblPersonal.Columns.Contains("GEBDAT"), r("GEBDAT"), DBNull.Value))
                            man.AddDataParameter("GESCHL", If(tblPersonal.Columns.Contains("GESCHL"), r("GESCHL"), DBNull.Value))
                            man.AddDataParameter("AKTPEN", If(tblPersonal.Columns.Contains("AKTPEN"), r("AKTPEN"), DBNull.Value))
                            man.AddDataParameter("BEXALSK", If(tblPersonal.Columns.Contains("BEXALSK"), r("BEXALSK"), DBNull.Value))
                            man.AddDataParameter("BEXALSL", If(tblPersonal.Columns.Contains("BEXALSL"), r("BEXALSL"), DBNull.Value))
                            man.AddDataParameter("ORGBEZ", If(tblPersonal.Columns.Contains("ORGBEZ"), r("ORGBEZ"), DBNull.Value))
                            man.AddDataParameter("PLZ", If(tblPersonal.Columns.Contains("PLZ"), r("PLZ"), DBNull.Value))
                            man.AddDataParameter("ORT", If(tblPersonal.Columns.Contains("ORT"), r("ORT"), DBNull.Value))
                            man.AddDataParameter("STR", If(tblPersonal.Columns.Contains("STR"), r("STR"), DBNull.Value))
                            man.AddDataParameter("DSTNRZ", If(tblPersonal.Columns.Contains("DSTNRZ"), r("DSTNRZ"), DBNull.Value))
                            man.AddDataParameter("DSTNRZK", If(tblPersonal.Columns.Contains("DSTNRZK"), r("DSTNRZK"), DBNull.Value))
                            man.AddDataParameter("ORGBEZZ", If(tblPersonal.Columns.Contains("ORGBEZZ"), r("ORGBEZZ"), DBNull.Value))
                            man.AddDataParameter("PLZ2", If(tblPersonal.Columns.Contains("PLZ2"), r("PLZ2"), DBNull.Value))
                            man.AddDataParameter("ORT2", If(tblPersonal.Columns.Contains("ORT2"), r("ORT2"), DBNull.Value))
                            man.AddDataParameter("STR2", If(tblPersonal.Columns.Contains("STR2"), r("STR2"), DBNull.Value))
                            man.AddDataParameter("BEXAUSM", If(tblPersonal.Columns.Contains("BEXAUSM"), r("BEXAUSM"), DBNull.Value))
                            man.AddDataParameter("BEXARTK", If(tblPersonal.Columns.Contains("BEXARTK"), r("BEXARTK"), DBNull.Value))
                            man.AddDataParameter("DVERWG", If(tblPersonal.Columns.Contains("DVERWG"), r("DVERWG"), DBNull.Value))
                            man.AddDataParameter("DPOABWE", If(tblPersonal.Columns.Contains("DPOABWE"), r("DPOABWE"), DBNull.Value))
                            man.AddDataParameter("ABWVON", If(tblPersonal.Columns.Contains("ABWVON"), r("ABWVON"), DBNull.Value))
                            man.AddDataParameter("ABWBIS", If(tblPersonal.Columns.Contains("ABWBIS"), r("ABWBIS"), DBNull.Value))
                            man.AddDataParameter("EINDAT", If(tblPersonal.Columns.Contains("EINDAT"), r("EINDAT"), DBNull.Value))
                            man.AddDataParameter("AUSDAT", If(tblPersonal.Columns.Contains("AUSDAT"), r("AUSDAT"), DBNull.Value))
                            man.AddDataParameter("KNAM", If(tblPersonal.Columns.Contains("KNAM"), r("KNAM"), DBNull.Value))
                            man.AddDataParameter("PNRExtern", If(tblPersonal.Columns.Contains("PNRExtern"), r("PNRExtern"), DBNull.Value))
                            man.AddDataParameter("MANDANT_ID", If(tblPersonal.Columns.Contains("MANDANT_ID"), r("MANDANT_ID"), DBNull.Value))

                            ' PENSDT is written as null when the source lacks a PENSDT column. It
                            ' is also null when EINDAT and PENSDT are both non-empty and the date
                            ' in EINDATDatum is later than the one in PENSDTDatum. Otherwise the
                            ' source value is kept. For example, EINDATDatum 01.03.2020 and
                            ' PENSDTDatum 01.01.2020 give null.
                            If tblPersonal.Columns.Contains("PENSDT") Then
                                If tblPersonal.Columns.Contains("EINDAT") Then
                                    If r("EINDAT").ToString <> String.Empty AndAlso r("PENSDT").ToString <> String.Empty AndAlso CDate(r("EINDATDatum")) > CDate(r("PENSDTDatum")) Then
                                        'wenn Eintrittsdatum nach dem Pensionisierungsdatum ist, dann Pensionisierungsdatum löschen
                                        man.AddDataParameter("PENSDT", DBNull.Value)
                                    Else
                                        man.AddDataParameter("PENSDT", If(tblPersonal.Columns.Contains("PENSDT"), r("PENSDT"), DBNull.Value))
                                    End If
                                Else
                                    man.AddDataParameter("PENSDT", If(tblPersonal.Columns.Contains("PENSDT"), r("PENSDT"), DBNull.Value))
                                End If

                            Else
                                man.AddDataParameter("PENSDT", DBNull.Value)
                            End If
                            man.AddDataParameter("PKR", If(tblPersonal.Columns.Contains("PKR"), r("PKR"), DBNull.Value))
                            man.AddDataParameter("PKRK", If(tblPersonal.Columns.Contains("PKRK"), r("PKRK"), DBNull.Value))
                            man.AddDataParameter("DZWK", If(tblPersonal.Columns.Contains("DZWK"), r("DZWK"), DBNull.Value))
                            man.AddDataParameter("DORT", If(tblPersonal.Columns.Contains("DORT"), r("DORT"), DBNull.Value))
                            man.AddDataParameter("AKGR2K", If(tblPersonal.Columns.Contains("AKGR2K"), r("AKGR2K"), DBNull.Value))
                            man.AddDataParameter("AKGR2L", If(tblPersonal.Columns.Contains("AKGR2L"), r("AKGR2L"), DBNull.Value))
                            man.AddDataParameter("BTITK", If(tblPersonal.Columns.Contains("BTITK"), r("BTITK"), DBNull.Value))
                            man.AddDataParameter("BTITL", If(tblPersonal.Columns.Contains("BTITL"), r("BTITL"), DBNull.Value))
                            man.AddDataParameter("FTITK", If(tblPersonal.Columns.Contains("FTITK"), r("FTITK"), DBNull.Value))
                            man.AddDataParameter("FTITL", If(tblPersonal.Columns.Contains("FTITL"), r("FTITL"), DBNull.Value))
                            ' The default PersType of 10 matches the default IN list built above,
                            ' so rows without a PersType column fall under the later VONDAT and
                            ' AUSDAT updates.
                            man.AddDataParameter("PersType", If(tblPersonal.Columns.Contains("PersType"), r("PersType"), 10))


                            man.PerformInsert()


                            ' The extended row carries the remark plus audit columns. Creator and
                            ' changer are user id 0, and both timestamps are the import date.
                            man = New InsertUpateManager(ds, "T_FMS_PERSON_EXTENDED")
                            man.AddDataParameter("PNR", If(Not tblPersonal.Columns.Contains("PNR"), DBNull.Value, Right("0000000" & pnr, 7)))
                            man.AddDataParameter("DVERNR", If(tblPersonal.Columns.Contains("DVERNR"), r("DVERNR"), DBNull.Value))
                            man.AddDataParameter("Bemerkung", If(tblPersonal.Columns.Contains("Bemerkung"), r("Bemerkung"), DBNull.Value))
                            man.AddDataParameter("CRUID", 0)
                            man.AddDataParameter("CRDAT", m_ImportDate)
                            man.AddDataParameter("CHUID", 0)
                            man.AddDataParameter("CHDAT", m_ImportDate)
                            man.PerformInsert()

                            ' The phone-directory row is rewritten only when at least one of these
                            ' six contact fields has a value. Klappe2, Zimmer or AbteilungsID
                            ' alone do not trigger it.
                            If (tblPersonal.Columns.Contains("HauptNrBez") AndAlso Not IsDBNull(r("HauptNrBez"))) OrElse
                                (tblPersonal.Columns.Contains("Klappe") AndAlso Not IsDBNull(r("Klappe"))) OrElse
                                (tblPersonal.Columns.Contains("Fax") AndAlso Not IsDBNull(r("Fax"))) OrElse
                                (tblPersonal.Columns.Contains("Handy") AndAlso Not IsDBNull(r("Handy"))) OrElse
                                (tblPersonal.Columns.Contains("HauptNrBezFax") AndAlso Not IsDBNull(r("HauptNrBezFax"))) OrElse
                                (tblPersonal.Columns.Contains("Email") AndAlso Not IsDBNull(r("Email"))) Then
                                ds.ExcecuteNonQuery("DELETE FROM T_telvz_vwMitarbeiterErw WHERE Id=" & ToSqlLiteral(Right("0000000" & r("PNR"), 7)))
                                Dim man2 = New InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")
                                man2.AddDataParameter("Id", If(Not tblPersonal.Columns.Contains("PNR"), DBNull.Value, pnr))
                                man2.AddDataParameter("HauptNrBez", If(tblPersonal.Columns.Contains("HauptNrBez"), r("HauptNrBez"), DBNull.Value))
                                man2.AddDataParameter("Klappe", If(tblPersonal.Columns.Contains("Klappe"), r("Klappe"), DBNull.Value))
                                man2.AddDataParameter("Klappe2", If(tblPersonal.Columns.Contains("Klappe2"), r("Klappe2"), DBNull.Value))
                                man2.AddDataParameter("Fax", If(tblPersonal.Columns.Contains("Fax"), r("Fax"), DBNull.Value))
                                man2.AddDataParameter("Handy", If(tblPersonal.Columns.Contains("Handy"), r("Handy"), DBNull.Value))
                                man2.AddDataParameter("HauptNrBezFax", If(tblPersonal.Columns.Contains("HauptNrBezFax"), r("HauptNrBezFax"), DBNull.Value))
                                man2.AddDataParameter("Email", If(tblPersonal.Columns.Contains("Email"), r("Email"), DBNull.Value))
                                man2.AddDataParameter("Zimmer", If(tblPersonal.Columns.Contains("Zimmer"), r("Zimmer"), DBNull.Value))
                                ' Without an AbteilungsID column, the department defaults to the
                                ' literal 000000.
                                man2.AddDataParameter("AbteilungsID", If(tblPersonal.Columns.Contains("AbteilungsID"), r("AbteilungsID"), "000000"))
                                man2.PerformInsert()
                            End If
                        Next
                        ' Persons of the imported types that still carry the empty VONDAT marker,
                        ' and that have neither a leaving nor a pension date, get the import date
                        ' (dd.MM.yyyy) as leaving date.
                        ds.ExcecuteNonQuery("UPDATE T_FMS_PERSON SET AUSDAT='" & m_ImportDate.ToString("dd.MM.yyyy") & "' WHERE VONDAT='' AND PERSTYPE in (" & strPersType & ") AND (ISNULL(AUSDAT,'')='' AND ISNULL(PENSDT,'')='')")
                        ' Stamps VONDAT with the import date for all persons of the imported
                        ' types. This replaces the temporary empty marker set before the loop.
                        ds.ExcecuteNonQuery("UPDATE T_FMS_PERSON SET VONDAT='" & m_ImportDate.ToString("dd.MM.yyyy") & "' WHERE PERSTYPE in (" & strPersType & ")")
                    Else
                        ' Mapping path, taken when the source has a FromSystem column. Only
                        ' columns the target tables also have are written, and existing rows are
                        ' updated instead of deleted.
                        LogInfo("Import Personen nur bestimmte Spalten/aus der Stored Procedure")
                        'Spaltennamen von den Personen aus der Tabelle holen und schauen welche Spalten mit welchen Daten bereits vorhanden sind

                        Dim sqlPers As String = "select top 1 * from t_fms_person"

                        ' Only the column set of this result is used, to decide which source
                        ' columns map onto T_FMS_PERSON.
                        Dim dtcolumn As DataTable = ds.RunQuery(sqlPers)

                        Dim sqlPersDetail As String = "select top 1 * from  T_telvz_vwMitarbeiterErw"

                        ' Likewise, only the column set is used, here for
                        ' T_telvz_vwMitarbeiterErw.
                        Dim dtcolumndetail As DataTable = ds.RunQuery(sqlPersDetail)

                        ' Collects every processed PNR as quoted, padded values with a trailing
                        ' comma, for example '0000123','0000456',.
                        Dim pnrs As String = ""

                        LogInfo("Durchlauf der Daten die aus der SP kommen")
                        For Each r As DataRow In tblPersonal.Rows


                            Dim pnr As String = ""
                            Dim PNRUnique As String = "PNR"
                            ' A non-null external number takes precedence as the matching key.
                            ' PNRUnique names the key column inserted into the SQL text and only
                            ' ever holds PNR or pnrextern.
                            If tblPersonal.Columns.Contains("pnrextern") AndAlso Not IsDBNull(r("pnrextern")) Then
                                pnr = r("pnrextern").ToString
                                PNRUnique = "pnrextern"
                            Else
                                pnr = r("pnr").ToString
                            End If
                            ' Fills a missing PNR from the person already stored under this
                            ' external number. pnr keeps the external number, because the lookups
                            ' below match on pnrextern.
                            If PNRUnique = "pnrextern" AndAlso IsDBNull(r("pnr")) Then
                                Dim checkpnr = ds.GetValue("select pnr from t_fms_person where pnrextern = @pnrextern", ds.GetNewParameter("@pnrextern", r("pnrextern")))
                                If checkpnr IsNot Nothing AndAlso Not IsDBNull(checkpnr) Then
                                    r("pnr") = Right("0000000" + checkpnr.ToString, 7)
                                End If
                            End If
                            If IsDBNull(r("pnr")) Then

                                ' Unlike the full-replace path, there is no start number here. The
                                ' next number follows the highest PersType 10 PNR.
                                Dim sqlqry = "select max(pnr) + 1 as nextpnr from T_FMS_Person where PersType = 10"

                                Dim maxDt = ds.RunQuery(sqlqry)


                                If maxDt.Rows.Count > 0 Then
                                    Dim nextPnr As String = Right("0000000" & maxDt.Rows(0)("nextpnr"), 7)
                                    r("pnr") = nextPnr
                                    ' pnr is replaced only when matching by PNR; when matching by
                                    ' pnrextern it must stay the external number.
                                    If PNRUnique = "PNR" Then
                                        pnr = nextPnr
                                    End If
                                End If

                            End If

                            ' Every source row is listed, including rows skipped below, so none of
                            ' them is marked as left by the final update.
                            pnrs = pnrs & "'" & Right("0000000" & r("pnr"), 7) & "',"

                            Dim SqlCheckPerson As String = "select * FROM T_FMS_PERSON WHERE " & PNRUnique & "=@pnr AND DVERNR=@dvernr and FromSystem is null"


                            ' Rows stored with a null FromSystem under this key are left
                            ' untouched. A count of zero means the person is either absent or
                            ' stored only with a FromSystem value.
                            If ds.RunQuery(SqlCheckPerson, ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@dvernr", r("DVERNR"))).Rows.Count = 0 Then 'Personen die importiert werden dürfen

                                LogInfo("Person (" & PNRUnique & "--" & pnr & ") ist noch nicht im System vorhanden (FromSystem is NULL)--> Import möglich")

                                LogInfo("Abfrage ob es die Person schon gibt mit einem Systemfrom - Unterscheidung ob insert oder Update")

                                Dim sqlCheckPersonWithSystem = "select * FROM T_FMS_PERSON WHERE " & PNRUnique & "=@pnr AND DVERNR=@dvernr"

                                Dim dtPerson As DataTable = ds.RunQuery(sqlCheckPersonWithSystem, ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@dvernr", r("DVERNR")))

                                ' Insert is False when no row exists, which selects PerformInsert
                                ' below. True means a row exists and selects the update path.
                                Dim Insert As Boolean = True

                                If dtPerson.Rows.Count = 0 Then
                                    Insert = False
                                    LogInfo("Insert: " & sqlCheckPersonWithSystem)
                                Else
                                    Insert = True
                                    LogInfo("Update: " & sqlCheckPersonWithSystem)
                                End If


                                'PersonenDaten in die t_fms_person übertragen
                                Dim man As New InsertUpateManager(ds, "T_FMS_PERSON")

                                LogInfo("durchlauf der Spalten die importiert gehören-T_FMS_PERSON - von der Stored Procedure")

                                ' Only source columns that also exist in T_FMS_PERSON are written.
                                ' PNR, PNRExtern and DVERNR are set only on insert, so an update
                                ' never rewrites the key it matches on.
                                For Each coloumTblperso As DataColumn In tblPersonal.Columns
                                    'bei diesen Spalten der SP auf T_FMS_PERSON Spalten mappen

                                    If dtcolumn.Columns.Contains(coloumTblperso.ColumnName) Then
                                        If coloumTblperso.ColumnName.ToLower = "pnr" Then

                                            If Insert = False Then
                                                man.AddDataParameter("PNR", Right("0000000" & r("PNR"), 7))
                                                LogInfo("pnr: " & Right("0000000" & r("PNR"), 7))
                                            End If

                                        ElseIf coloumTblperso.ColumnName.ToLower = "pnrextern" Then

                                            If Insert = False Then
                                                man.AddDataParameter("PNRExtern", r("PNRExtern"))
                                                LogInfo("PNRExtern: " & r("PNRExtern"))
                                            End If

                                        ElseIf coloumTblperso.ColumnName.ToLower = "dvernr" Then


                                            If Insert = False Then
                                                man.AddDataParameter("DVERNR", r("DVERNR"))
                                            End If

                                        ElseIf coloumTblperso.ColumnName.ToLower = "perstype" Then
                                            ' Inside this loop the PersType column exists, so the
                                            ' source value is always taken here.
                                            man.AddDataParameter("PersType", If(tblPersonal.Columns.Contains("PersType"), r("PersType"), 10))
                                        ElseIf coloumTblperso.ColumnName.ToLower = "pensdt" Then

                                            ' Applies the same PENSDT rule as the full-replace
                                            ' path: clear it when EINDATDatum is later than
                                            ' PENSDTDatum.
                                            If tblPersonal.Columns.Contains("PENSDT") Then
                                                If tblPersonal.Columns.Contains("EINDAT") Then
                                                    If r("EINDAT").ToString <> String.Empty AndAlso r("PENSDT").ToString <> String.Empty AndAlso CDate(r("EINDATDatum")) > CDate(r("PENSDTDatum")) Then
                                                        'wenn Eintrittsdatum nach dem Pensionisierungsdatum ist, dann Pensionisierungsdatum löschen
                                                        man.AddDataParameter("PENSDT", DBNull.Value)
                                                    Else
                                                        man.AddDataParameter("PENSDT", If(tblPersonal.Columns.Contains("PENSDT"), r("PENSDT"), DBNull.Value))
                                                    End If
                                                Else
                                                    man.AddDataParameter("PENSDT", If(tblPersonal.Columns.Contains("PENSDT"), r("PENSDT"), DBNull.Value))
                                                End If
                                            Else
                                                man.AddDataParameter("PENSDT", DBNull.Value)
                                            End If
                                        Else
                                            ' Every other matching column, FromSystem included, is
                                            ' copied unchanged from the source row.
                                            man.AddDataParameter(coloumTblperso.ColumnName, r(coloumTblperso.ColumnName))
                                        End If

                                    End If

                                Next


                                If Insert = False Then
                                    man.PerformInsert()
                                    LogInfo("Insert der Person (" & pnr & "' / DVERNR= " & r("DVERNR") & ") erfolgreich")
                                Else
                                    ' The update matches on the same key used for the lookup
                                    ' (padded PNR or external number) plus DVERNR.
                                    If PNRUnique.ToLower = "pnr" Then
                                        man.AddWhereParameter("PNR", Right("0000000" & r("PNR"), 7))
                                    ElseIf PNRUnique.ToLower = "pnrextern" Then
                                        man.AddWhereParameter("PNRExtern", r("PNRextern"))
                                    End If
                                    man.AddWhereParameter("DVERNR", r("DVERNR"))
                                    man.PerformUpdate()
                                    LogInfo("Update für die Person(" & PNRUnique & "= " & pnr & "' / DVERNR= " & r("DVERNR") & ") erfolgreich")
                                End If


                                'PersonenDaten in die t_telvz_vwMitarbeiterErw Tabelle übertragen
                                LogInfo("durchlauf der Spalten die importiert gehören-T_telvz_vwMitarbeiterErw")
                                LogInfo("Abfrage ob es die Person schon gibt mit einem Systemfrom - Unterscheidung ob insert oder Update")


                                Dim manDetail = New InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")
                                Dim sqlCheckPersonDetail = "select * FROM T_telvz_vwMitarbeiterErw WHERE id=@id"
                                ' The directory row is keyed by the row's PNR value, which may
                                ' have been filled in above.
                                Dim dtDetail As DataTable = ds.RunQuery(sqlCheckPersonDetail, ds.GetNewParameter("@id", r("PNR")))

                                Dim importBelow As Boolean = False
                                For Each coloum As DataColumn In tblPersonal.Columns
                                    If dtcolumndetail.Columns.Contains(coloum.ColumnName) Or coloum.ColumnName.ToLower = "pnr" Then
                                        importBelow = True
                                        If coloum.ColumnName.ToLower = "pnr" Then

                                            ' Id is set only for a new directory row. For an
                                            ' existing row it serves as the WHERE key instead.
                                            If dtDetail.Rows.Count = 0 Then
                                                LogInfo("pnr:" & r("PNR"))
                                                manDetail.AddDataParameter("Id", r("PNR"))

                                            End If

                                        Else

                                            manDetail.AddDataParameter(coloum.ColumnName, r(coloum.ColumnName))

                                        End If

                                    End If


                                Next


                                If importBelow = True Then
                                    If dtDetail.Rows.Count = 0 Then

                                        manDetail.PerformInsert()
                                        LogInfo("Insert der Person in die T_telvz_vwMitarbeiterErw erfolgreich(" & r("PNR") & ")")

                                    Else
                                        manDetail.AddWhereParameter("id", r("PNR"))
                                        manDetail.PerformUpdate()
                                        LogInfo("Update der Person in die T_telvz_vwMitarbeiterErw erfolgreich(" & r("PNR") & ")")

                                    End If
                                Else
                                    LogInfo("kein Import - keine Spalte vorhanden")
                                End If


                            Else

                                LogInfo("Kein Import möglich - Person ist schon vorhanden (" & r("pnr") & ")")
                            End If


                        Next

                        ' Builds the rows for a table-valued parameter: one per entry of pnrs with
                        ' the quotes removed. The trailing comma yields a final empty entry.
                        ' ADO.NET maps the columns by position onto the dbo.StringList table type.
                        Dim dt As New DataTable
                        dt.Columns.Add("string")

                        For Each st As String In pnrs.Split(",")


                            dt.Rows.Add(st.Replace("'", ""))


                        Next

                        Dim pnrsParam = ds.GetNewParameter("@pnrs", dt)
                        CType(pnrsParam, SqlParameter).SqlDbType = SqlDbType.Structured
                        CType(pnrsParam, SqlParameter).TypeName = "dbo.StringList"

                        ' Trimming only affects the logged list; the parameter rows were already
                        ' built.
                        pnrs = pnrs.TrimEnd(",")

                        ' Persons of the imported types get the import date as leaving date when
                        ' they have no leaving or pension date, a non-blank FromSystem, and a PNR
                        ' not listed in this import. Persons stored with a null FromSystem are
                        ' never affected.
                        Dim sql As String = "update t_fms_person set ausdat='" & m_ImportDate.ToString("dd.MM.yyyy") & "' WHERE PERSTYPE in (" & strPersType & ") AND (ISNULL(AUSDAT,'')='' AND ISNULL(PENSDT,'')='')" & vbNewLine
                        sql &= "and len(replace(Fromsystem,' ','')) > 0 " & vbNewLine
                        sql &= "and pnr not in (select string from @pnrs)"

                        LogInfo("Update von den Personen die es nicht mehr im Importfile gibt und noch kein Ausdat oder Pensdat haben")
                        LogInfo("vorh. PNR:" & pnrs)
                        LogInfo(sql)
                        ds.ExcecuteNonQuery(sql, pnrsParam)
                    End If
                Else
                    LogInfo("Von der SP kommen keine Daten zurück")
                End If
            Else
                LogInfo("Stored Procedure für Personenimport ist nicht vorhanden. (" + Import_Personaldaten + ")")
            End If
            LogInfo("Ende ImportPersonaldaten")
        End If
    End Sub

    ''' <summary>
    ''' Quotes a value for direct inclusion in SQL text by doubling single quotes and wrapping the
    ''' result in quotes. For example, O'Neil becomes 'O''Neil' and 10 becomes '10'.
    ''' </summary>
    Private Shared Function ToSqlLiteral(value As Object) As String
        Return "'" & Replace("" & value, "'", "''") & "'"
    End Function

#End Region

End Class
