' Companies, properties (Liegenschaften) and objects are read from configured stored procedures
' and either inserted into or updated in local tables, alongside find-or-create helpers for the
' state, Bundesland, district, municipality, cadastral municipality, land-register and plot lookup
' tables. Each import runs only when its procedure name is set and listed in the passed procedures
' table, then gates on CheckImportCount before walking the rows. For each row it queries the
' target table by key to choose between insert and update. Every write builds one
' InsertUpateManager, fills data and where parameters, and ends with a single PerformInsert or
' PerformUpdate. The lookup helpers take the parent level's key as a parameter, so
' AbfrageBundesland expects a state code of the kind AbfrageStaat returns.
Imports System.Activities
Imports TORTERIO.BLL
Imports TORTERIO.PM.Activities.Extensions
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.XMLStructure
Imports System.Data.OleDb
Imports System.Data.Common
Imports TORTERIO.MailKit.BLL

Partial Public Class DataImport
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Writes each source company into t_firmenverwaltung, resolving its autoid first. It then
    ''' writes a person record for the company and a contact-person row plus a person record for the
    ''' contact, all tied to that autoid. An empty Import_Firma skips the whole method, including
    ''' its start and end log lines.
    ''' </summary>
    Private Sub ImportFirma(ByVal ds As TORTERIODataSource, ByVal procedures As DataTable)
        If Import_Firma <> String.Empty Then
            LogInfo("Beginne Import Firmendaten")
            ' The procedure runs only when a row named exactly Import_Firma exists in procedures;
            ' otherwise only an info line is logged.
            If procedures.Select("name='" & Import_Firma & "'").Length > 0 Then
                Dim tblDaten As DataTable
                tblDaten = ds.ExcecuteProcedureQuery(Import_Firma)

                ' When CheckImportCount returns False, no row of this result is written.
                If CheckImportCount("ImportFirmendaten", tblDaten) Then

                    ' Optional columns are copied only if the procedure returns them, so a
                    ' procedure without, for example, "projekt" still imports. The query is
                    ' deferred and is re-evaluated against the same column set for each row.
                    Dim allColumns = New String() {"gewerk", "ankonr", "uidnummer", "liegid", "projekt"}
                    Dim lstColumns = From c As String In allColumns Where tblDaten.Columns.Contains(c)
                    'Prüfen ob FirmaUID vorhanden ist

                    For Each objDaten As DataRow In tblDaten.Rows
                        ' Stays 0 until a unique match or the insert supplies the autoid.
                        Dim firmaAutoid As Integer = 0
                        Dim daFirmaAutoid As DataTable
                        Dim blnDoppelteFirmenautouid As Boolean = False
                        ' Both matching branches replace this with a query result. That result
                        ' later decides whether a second lookup by name is needed.
                        daFirmaAutoid = New DataTable
                        ' firmenautouid takes priority, and companyname is used only when the UID
                        ' is empty. A query returning more than one row marks the row as
                        ' ambiguous, so it is skipped.
                        If objDaten("firmenautouid").ToString <> String.Empty Then

                            daFirmaAutoid = ds.RunQuery("select autoid from t_firmenverwaltung where firmenUID = @firmenUID",
                                                            ds.GetNewParameter("@firmenUID", objDaten("firmenautouid").ToString()))
                            If daFirmaAutoid.Rows.Count > 1 Then
                                blnDoppelteFirmenautouid = True

                            ElseIf daFirmaAutoid.Rows.Count = 1 Then

                                ' Exactly one match supplies the autoid. Zero matches leave it at
                                ' 0 and let the row proceed towards an insert.
                                firmaAutoid = daFirmaAutoid.Rows(0)("AutoId")

                            End If

                        ElseIf objDaten("companyname").ToString <> String.Empty Then
                            ' A name lookup is used because no UID was given. The same rule
                            ' applies: several matches mark the row as ambiguous.
                            daFirmaAutoid = ds.RunQuery("Select autoid from t_firmenverwaltung where firma=@firma",
                                                            ds.GetNewParameter("@firma", objDaten("companyname").ToString()))

                            If daFirmaAutoid.Rows.Count > 1 Then
                                blnDoppelteFirmenautouid = True

                            ElseIf daFirmaAutoid.Rows.Count = 1 Then

                                firmaAutoid = daFirmaAutoid.Rows(0)("AutoId")

                            End If


                        Else
                            ' The duplicate flag is set, so the row is skipped below.
                            LogError("Zeile '" & objDaten.ToString & "' benötigt entweder eine UID oder einen Firmennamen.", Nothing)
                            ' This row is also logged as ambiguous below, so a row without UID and
                            ' name produces two error lines.
                            blnDoppelteFirmenautouid = True
                        End If


                        ' Only rows with a unique or absent match reach the write.
                        If blnDoppelteFirmenautouid = False Then
                            ' One manager collects the columns for either statement. Insert or
                            ' update is chosen only after the possible second lookup.
                            Dim im As New InsertUpateManager(ds, "t_firmenverwaltung")


                            im.AddDataParameter("Firma", objDaten("companyname").ToString())
                            im.AddDataParameter("plz", objDaten("zip").ToString())
                            im.AddDataParameter("ort", objDaten("city").ToString())
                            im.AddDataParameter("adresse", objDaten("street").ToString())
                            im.AddDataParameter("homepage", objDaten("businessHomepage").ToString())
                            im.AddDataParameter("email", objDaten("email2").ToString())
                            ' Every written company gets chuid 0 and the run's m_ImportDate as its
                            ' change stamp.
                            im.AddDataParameter("chuid", 0)
                            im.AddDataParameter("chdat", m_ImportDate)
                            ' These values are passed without ToString, so a DBNull from the
                            ' procedure is passed as DBNull rather than as an empty string.
                            im.AddDataParameter("IBAN", objDaten("IBAN"))
                            im.AddDataParameter("AraNr", objDaten("pnr"))
                            im.AddDataParameter("handy", objDaten("handy"))
                            im.AddDataParameter("tel", objDaten("tel"))
                            im.AddDataParameter("bemerkung", objDaten("bemerkung"))


                            For Each colName As String In lstColumns
                                im.AddDataParameter(colName, objDaten(colName))
                            Next

                            ' When the UID lookup found nothing, the company is searched again by
                            ' name. A company stored under its name but without this UID is then
                            ' updated instead of inserted twice. For example, unknown UID "X" with
                            ' an existing name "Alpha" leads to an update of the Alpha row. If
                            ' this name query returns several rows, the first one is updated.
                            If daFirmaAutoid.Rows.Count = 0 Then
                                'Firma ist noch nicht vorhanden
                                Dim strSQL As String = "Select autoid from t_firmenverwaltung where firma=@firma"
                                daFirmaAutoid = ds.RunQuery(strSQL, ds.GetNewParameter("@firma", objDaten("companyname").ToString()))
                            End If

                            If daFirmaAutoid.Rows.Count = 0 Then
                                ' FirmenUID is written only on insert, so updates never change a
                                ' stored UID.
                                im.AddDataParameter("FirmenUID", objDaten("firmenautouid").ToString())
                                im.PerformInsert()
                                ' The new company's autoid is taken as the table's highest autoid,
                                ' read right after the insert.
                                Dim strselectSQL As String = "Select max(autoid) As autoid from t_firmenverwaltung"
                                firmaAutoid = ds.RunQuery(strselectSQL).Rows(0)("autoid")
                                LogInfo("Einfügen einer neuen Firma (FirmenAutoid:" & firmaAutoid & " / " & objDaten("companyname") & ")")


                            Else
                                firmaAutoid = daFirmaAutoid.Rows(0)("autoid")
                                ' The update is restricted to the resolved row by autoid.
                                im.AddWhereParameter("autoid", firmaAutoid)
                                im.PerformUpdate()
                                LogInfo("Update einer Firma (FirmenAutoid:" & firmaAutoid & " / " & objDaten("companyname") & ")")
                            End If
                            Dim Bezeichnung As String = objDaten("companyname").ToString()
                            ' The company's person record uses the company name as both name
                            ' values and 10005 as the type value, where the contact person uses
                            ' 10010. Address fields come from zip, street and city, and the email
                            ' comes from email2.
                            InsertUpdatePersdatenFromFirma(ds, Bezeichnung, Bezeichnung, 10005, objDaten("email2").ToString(), "", "", "", objDaten("zip").ToString(), objDaten("street").ToString(), objDaten("city").ToString(), objDaten("companyname").ToString(), firmaAutoid)

                            ' The contact person is identified by the pair of company id and
                            ' email. The lookup below chooses between insert and update.
                            Dim imAnsprechpartner = New InsertUpateManager(ds, "T_FIRMENVERWALTUNG_ANSPRECHPARTNER")
                            imAnsprechpartner.AddDataParameter("Ansprechperson", objDaten("givenname").ToString() & " " & objDaten("surname").ToString())
                            imAnsprechpartner.AddDataParameter("Email", objDaten("email").ToString())
                            imAnsprechpartner.AddDataParameter("Fax", objDaten("fax").ToString())
                            imAnsprechpartner.AddDataParameter("Telefon", objDaten("tel").ToString())
                            imAnsprechpartner.AddDataParameter("Mobil", objDaten("handy"))
                            ' Every imported contact gets AnsprechTyp 10.
                            imAnsprechpartner.AddDataParameter("AnsprechTyp", 10)
                            Dim strSqlAnsprechpartner = "select * from T_FIRMENVERWALTUNG_ANSPRECHPARTNER where firmenid=@firmenid and email = @email"
                            ' An empty or DBNull email becomes "" through ToString, so it matches
                            ' an existing contact of this company whose email is an empty string.
                            If ds.RunQuery(strSqlAnsprechpartner, ds.GetNewParameter("@firmenid", firmaAutoid),
                                           ds.GetNewParameter("@email", objDaten("email").ToString())).Rows.Count = 0 Then
                                ' FirmenId is set as data only on insert. On update, FirmenId and
                                ' Email act only as the where condition.
                                imAnsprechpartner.AddDataParameter("FirmenId", firmaAutoid)
                                imAnsprechpartner.PerformInsert()
                            Else
                                imAnsprechpartner.AddWhereParameter("FirmenId", firmaAutoid)
                                imAnsprechpartner.AddWhereParameter("Email", objDaten("email").ToString())
                                imAnsprechpartner.PerformUpdate()
                            End If
                            ' The name is given name plus a space plus surname. With both empty it
                            ' is a single space.
                            Dim vname = objDaten("givenname").ToString() & " " & objDaten("surname").ToString()
                            InsertUpdatePersdatenFromFirma(ds, vname, vname, 10010, objDaten("email").ToString(), objDaten("fax").ToString(), "", objDaten("handy").ToString(), "", "", "", objDaten("companyname").ToString(), firmaAutoid)
                        Else
                            LogError("Zeile '" & objDaten.ToString & "' hat keine eindeutige UID oder Firmennamen.", Nothing)
                        End If


                    Next

                End If
            Else
                LogInfo("Stored Procedure für Firmendaten ist nicht vorhanden. (" & Import_Firma & ")")
            End If
            LogInfo("Ende Import Firmendaten")
        End If
    End Sub

    ''' <summary>
    ''' Inserts each source property into t_liegenschaft or updates only its changed columns, keyed
    ''' by liegid. An empty Import_Liegenschaft skips the method.
    ''' </summary>
    Private Sub ImportLiegenschaft(ByVal ds As TORTERIODataSource, ByVal procedures As DataTable)
        If Import_Liegenschaft <> String.Empty Then
            LogInfo("Beginne Import/Update Liegenschaft")
            If procedures.Select("name='" & Import_Liegenschaft & "'").Length > 0 Then
                Dim tblDaten As DataTable
                tblDaten = ds.ExcecuteProcedureQuery(Import_Liegenschaft)

                If CheckImportCount("ImportLiegenschaft", tblDaten) Then

                    ' A missing required column throws before any row is written, which aborts the
                    ' whole property import. The check relies on Columns.Contains, which ignores
                    ' case.
                    For Each col As String In "LIEGID,WIRTSCHAFTSKOERPER,STRASSE,PLZ,ORT".Split(","c)
                        If Not tblDaten.Columns.Contains(col) Then
                            Throw New InvalidOperationException("Liegenschaftsimport - Zu wenig Daten angegeben, Feld: " & col & " fehlt.")
                        End If
                    Next
                    ' The whole table is loaded once before the loop and used only as the
                    ' comparison snapshot for changes. Rows inserted during this run are not in
                    ' it. A second source row with the same liegid therefore finds the record in
                    ' the database but not in the snapshot, and is neither inserted nor updated.
                    Dim strSql As String = "select  * from t_liegenschaft"
                    Dim daLIegenschaft As DataTable
                    daLIegenschaft = ds.RunQuery(strSql)
                    For Each objDaten As DataRow In tblDaten.Rows
                        Dim QueSql As String = "select * from t_liegenschaft where liegid=@liegid"
                        Dim ergebnis As DataTable
                        ' The live query, not the snapshot, decides between insert and existing
                        ' record.
                        ergebnis = ds.RunQuery(QueSql, ds.GetNewParameter("@liegid", objDaten("liegid").ToString()))
                        Dim dvDaLIegenschaft As DataView = daLIegenschaft.DefaultView
                        ' The shared DefaultView is filtered again for each row, so only the
                        ' current liegid is visible.
                        dvDaLIegenschaft.RowFilter = "liegid='" & objDaten("liegid").ToString() & "'"
                        Dim im As New InsertUpateManager(ds, "t_liegenschaft")
                        If ergebnis.Rows.Count = 0 Then
                            'LiegenschaftNeu anlegen
                            For Each col As DataColumn In tblDaten.Columns
                                ' Every source column except "id", compared in lower case, is
                                ' inserted under its own name. The procedure's column names must
                                ' therefore match t_liegenschaft.
                                If col.ColumnName.ToString.ToLower <> "id" Then
                                    im.AddDataParameter(col.ColumnName, objDaten(col.ColumnName))
                                End If


                            Next

                            im.PerformInsert()
                            LogInfo("Liegenschaft wurde hinzugefügt " & objDaten("liegid"))
                        Else
                            'Bestehende Liegenschaft prüfen ob Änderungen vorhanden sind
                            If dvDaLIegenschaft.Count > 0 Then
                                Dim rowIst As DataRowView
                                rowIst = dvDaLIegenschaft.Item(0)
                                Dim blnChanges As Boolean = False
                                ' The liegid column becomes the where condition. Other columns are
                                ' compared as strings against the snapshot, and only differing
                                ' ones are added. For example, snapshot ORT "Wien" against source
                                ' "Wien " counts as a change.
                                For Each col As DataColumn In tblDaten.Columns
                                    If col.ColumnName.ToString.ToLower = "liegid" Then
                                        im.AddWhereParameter(col.ColumnName, objDaten(col.ColumnName))
                                    ElseIf col.ColumnName.ToString.ToLower <> "id" Then
                                        If rowIst(col.ColumnName).ToString <> objDaten(col.ColumnName).ToString Then
                                            im.AddDataParameter(col.ColumnName, objDaten(col.ColumnName))
                                            blnChanges = True
                                        End If
                                    End If
                                Next
                                ' Unchanged rows cause neither an update nor a log line.
                                If blnChanges Then
                                    im.PerformUpdate()
                                    LogInfo("Liegenschaftsdaten wurde geändert " & objDaten("liegid"))
                                End If

                            End If

                        End If

                    Next
                End If

            Else
                LogInfo("Stored Procedure für Liegenschaftsdaten ist nicht vorhanden. (" & Import_Liegenschaft & ")")
            End If
            LogInfo("Ende Import Liegenschaften")
        End If
    End Sub
    ''' <summary>
    ''' Works like the property import but for t_objekt, keyed by the pair liegid and objid, with
    ''' LIEGID, OBJID and BEZ required. Unlike the property import, new rows copy every source
    ''' column, including any "id" column.
    ''' </summary>
    Private Sub ImportObjekt(ByVal ds As TORTERIODataSource, ByVal procedures As DataTable)
        If Import_Objekt <> String.Empty Then
            LogInfo("Beginne Import/Update Objekt")
            If procedures.Select("name='" & Import_Objekt & "'").Length > 0 Then
                Dim tblDaten As DataTable
                tblDaten = ds.ExcecuteProcedureQuery(Import_Objekt)

                If CheckImportCount("ImportObjekt", tblDaten) Then

                    For Each col As String In "LIEGID,OBJID,BEZ".Split(","c)
                        If Not tblDaten.Columns.Contains(col) Then
                            Throw New InvalidOperationException("Objektimport - Zu wenig Daten angegeben, Feld: " & col & " fehlt.")
                        End If
                    Next
                    Dim strSql As String = "select  * from t_objekt"
                    Dim daObjekt As DataTable
                    daObjekt = ds.RunQuery(strSql)
                    For Each objDaten As DataRow In tblDaten.Rows
                        Dim QueSql As String = "select * from t_objekt where liegid=@liegid and objid=@objid"
                        Dim daOK As DataTable
                        daOK = ds.RunQuery(QueSql, ds.GetNewParameter("@liegid", objDaten("liegid").ToString()),
                                           ds.GetNewParameter("@objid", objDaten("objid").ToString()))
                        Dim DvOK As DataView = daObjekt.DefaultView
                        ' The snapshot view is filtered on both key columns so that it shows only
                        ' this object.
                        DvOK.RowFilter = "liegid='" & objDaten("liegid").ToString() & "' and objid='" & objDaten("objid").ToString() & "'"

                        Dim im As New InsertUpateManager(ds, "t_objekt")
                        If daOK.Rows.Count = 0 Then
                            'Objekt neu anlegen
                            For Each col As DataColumn In tblDaten.Columns

                                im.AddDataParameter(col.ColumnName, objDaten(col.ColumnName))

                            Next

                            im.PerformInsert()
                            LogInfo("Objekt wurde hinzugefügt " & objDaten("liegid") & "-" & objDaten("objid"))
                        Else
                            'Bestehendes Objekt prüfen ob Änderungen vorhanden sind

                            Dim blnChanges As Boolean = False
                            If DvOK.Count > 0 Then
                                Dim rowIst As DataRowView
                                rowIst = DvOK.Item(0)
                                For Each col As DataColumn In tblDaten.Columns
                                    ' Both key columns go into the where condition, and only the
                                    ' remaining changed columns are updated.
                                    If col.ColumnName.ToString.ToLower = "liegid" OrElse col.ColumnName.ToString.ToLower = "objid" Then
                                        im.AddWhereParameter(col.ColumnName, objDaten(col.ColumnName))
                                    Else
                                        If rowIst(col.ColumnName).ToString <> objDaten(col.ColumnName).ToString Then
                                            im.AddDataParameter(col.ColumnName, objDaten(col.ColumnName))
                                            blnChanges = True
                                        End If
                                    End If
                                Next

                                If blnChanges Then
                                    im.PerformUpdate()
                                    ' The change log names only the liegid, not the objid.
                                    LogInfo("Objektdaten wurde geändert " & objDaten("liegid"))
                                End If

                            End If

                        End If

                    Next
                End If

            Else
                LogInfo("Stored Procedure für Objektdaten ist nicht vorhanden. (" & Import_Objekt & ")")
            End If
            LogInfo("Ende Import Objekt")
        End If
    End Sub

    ''' <summary>
    ''' Returns the staatkz of the first matching state, or the next free one (the highest plus
    ''' 1) after inserting a new state with it. After an error it returns 0.
    ''' </summary>
    Private Function AbfrageStaat(ByVal ds As TORTERIODataSource, ByVal Staat As String) As Integer
        Try

            Dim StaatSQL As String = "select * from LDB_TASTAAT where staat=@staat"
            Dim tbtStaat As System.Data.DataTable
            ' A Nothing state is searched as an empty string, but it is inserted below as the raw
            ' argument.
            tbtStaat = ds.RunQuery(StaatSQL, ds.GetNewParameter("@staat", If(Staat, String.Empty)))

            If tbtStaat.Rows.Count = 0 Then
                Dim staatkz As Integer = BLL.FMCommon.GetMaxAutoIDFromTable(ds, "LDB_TASTAAT", "STAATKZ") + 1
                Dim im As New BLL.InsertUpateManager(ds, "LDB_TASTAAT")
                im.AddDataParameter("staat", Staat)
                ' New states always get "A" for both PostKZ and EKISKZ.
                im.AddDataParameter("PostKZ", "A")
                im.AddDataParameter("EKISKZ", "A")
                im.AddDataParameter("STAATKZ", staatkz)
                im.PerformInsert()
                Return staatkz
            Else
                Return tbtStaat.Rows(0)("staatkz")
            End If


        Catch ex As Exception
            LogInfo("Fehler bei der Abfrage(Staat) " & vbNewLine & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Finds the Bundesland by state code and name, and otherwise inserts it with the given number.
    ''' It returns the stored bdlnr, or the given number converted with CInt. A non-numeric number
    ''' makes CInt throw after the insert has run. That error is logged, and the function then
    ''' returns 0.
    ''' </summary>
    Private Function AbfrageBundesland(ByVal ds As TORTERIODataSource, ByVal StaatKZ As Integer, ByVal Bundesland As String, Bundeslandnr As String) As Integer
        Try

            Dim BundeslandSQL As String = "select * from LDB_TABDL where staatkz=@staatkz and bdlname=@bdlname"
            Dim tbtBundesland As System.Data.DataTable
            tbtBundesland = ds.RunQuery(BundeslandSQL, ds.GetNewParameter("@staatkz", CStr(StaatKZ)),
                                        ds.GetNewParameter("@bdlname", If(Bundesland, String.Empty)))

            If tbtBundesland.Rows.Count = 0 Then
                Dim im As New BLL.InsertUpateManager(ds, "LDB_TABDL")
                im.AddDataParameter("staatkz", StaatKZ)
                im.AddDataParameter("bdlname", Bundesland)
                im.AddDataParameter("bdlnr", Bundeslandnr)
                im.PerformInsert()
                Return CInt(Bundeslandnr)
            Else
                Return tbtBundesland.Rows(0)("bdlnr")
            End If


        Catch ex As Exception
            LogInfo("Fehler bei der Abfrage(Bundesland) " & vbNewLine & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The district is identified by Bundesland number and district number. Both branches return
    ''' BezirkNr, so the query only decides whether a row is inserted. An exception is logged, and
    ''' the result is then Nothing.
    ''' </summary>
    Private Function AbfrageBezirk(ByVal ds As TORTERIODataSource, ByVal BundeslandID As Integer, ByVal BezirkNr As String, Bezirkname As String) As String
        Try

            Dim BezirkSQL As String = "select * from LDB_TABEZ where " & _
                                     " bdlnr=@bdlnr and BEZNR=@beznr"
            Dim tbtBezirk As System.Data.DataTable
            tbtBezirk = ds.RunQuery(BezirkSQL, ds.GetNewParameter("@bdlnr", CStr(BundeslandID)),
                                    ds.GetNewParameter("@beznr", If(BezirkNr, String.Empty)))

            If tbtBezirk.Rows.Count = 0 Then
                Dim im As New BLL.InsertUpateManager(ds, "LDB_TABEZ")
                im.AddDataParameter("BDLNR", BundeslandID)
                im.AddDataParameter("BEZNR", BezirkNr)
                im.AddDataParameter("BEZNAME", Bezirkname)
                im.PerformInsert()
                Return BezirkNr
            Else
                Return BezirkNr


            End If


        Catch ex As Exception
            LogInfo("Fehler bei der Abfrage(Bezirk) " & vbNewLine & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the district lookup, with the municipality number as the third key. The name
    ''' is used only when a row is inserted.
    ''' </summary>
    Private Function AbfrageGemeinde(ByVal ds As TORTERIODataSource, ByVal BundeslandID As Integer, ByVal BezirkNr As String, Gemeindenr As String, GemeindeName As String) As String
        Try

            Dim GemeindeSQL As String = "select * from LDB_TAGEM where " & _
                                     " bdlnr=@bdlnr and BEZNR=@beznr and gemnr=@gemnr"
            Dim tbtGemeinde As System.Data.DataTable
            tbtGemeinde = ds.RunQuery(GemeindeSQL, ds.GetNewParameter("@bdlnr", CStr(BundeslandID)),
                                      ds.GetNewParameter("@beznr", If(BezirkNr, String.Empty)),
                                      ds.GetNewParameter("@gemnr", If(Gemeindenr, String.Empty)))

            If tbtGemeinde.Rows.Count = 0 Then
                Dim im As New BLL.InsertUpateManager(ds, "LDB_TAGEM")
                im.AddDataParameter("BDLNR", BundeslandID)
                im.AddDataParameter("BEZNR", BezirkNr)
                im.AddDataParameter("GemNR", Gemeindenr)
                im.AddDataParameter("Gemname", GemeindeName)
                im.PerformInsert()
                Return Gemeindenr
            Else
                Return Gemeindenr


            End If


        Catch ex As Exception
            LogInfo("Fehler bei der Abfrage(Gemeinde) " & vbNewLine & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The cadastral municipality is looked up by kgnr alone. Bundesland, district and municipality
    ''' are used only for the insert. A different parent hierarchy for an existing kgnr is therefore
    ''' ignored.
    ''' </summary>
    Private Function AbfrageKatastralGemeinde(ds As TORTERIODataSource, BundeslandID As Integer, BezirkNr As String, Gemeindenr As String, KGNummer As String, KGName As String) As String
        Try

            Dim KatastralGemeindeSQL As String = "select * from LDB_TBLKG where " & _
                                     " kgnr=@kgnr"
            Dim tbtGemeinde As System.Data.DataTable
            tbtGemeinde = ds.RunQuery(KatastralGemeindeSQL, ds.GetNewParameter("@kgnr", If(KGNummer, String.Empty)))

            If tbtGemeinde.Rows.Count = 0 Then
                Dim im As New BLL.InsertUpateManager(ds, "LDB_TBLKG")
                im.AddDataParameter("BDLNR", BundeslandID)
                im.AddDataParameter("BEZNR", BezirkNr)
                im.AddDataParameter("GemNR", Gemeindenr)
                im.AddDataParameter("kgnr", KGNummer)
                ' In Visual Basic, Nothing compares equal to String.Empty, so a missing name also
                ' falls back to the KG number as kgbez.
                If KGName <> String.Empty Then
                    im.AddDataParameter("kgbez", KGName)
                Else
                    im.AddDataParameter("kgbez", KGNummer)
                End If

                im.PerformInsert()
                Return KGNummer
            Else
                Return KGNummer


            End If


        Catch ex As Exception
            LogInfo("Fehler bei der Abfrage(Gemeinde) " & vbNewLine & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Ensures a land-register row exists. When GBNr is Nothing or empty, KGNr serves as the
    ''' register number for both the check and the insert. For example, KGNr "K1" with GBNr ""
    ''' checks and inserts gbnr "K1". It returns True whether or not a row was inserted, and False
    ''' only when an exception occurred.
    ''' </summary>
    Public Shared Function InsertGrundbuch(ds As TORTERIODataSource, KGNr As String, GBNr As String, GBBez As String, GBAnmerkung As String) As Boolean
        Try
            Dim strSQL As String = "select count(*) as cnt from ldb_tblgb where gbnr=@gbnr"
            Dim DatabaseCount = ds.RunQuery(strSQL, ds.GetNewParameter("@gbnr", If(String.IsNullOrEmpty(GBNr), If(KGNr, String.Empty), GBNr))).Rows(0)("cnt")

            ' The count comes back as an Object and is compared through late binding.
            If DatabaseCount = 0 Then

                Dim im As New BLL.InsertUpateManager(ds, "LDB_TBLGB")
                im.AddDataParameter("KGNR", KGNr)
                If GBNr = String.Empty Then
                    im.AddDataParameter("GBNR", KGNr)
                Else
                    im.AddDataParameter("GBNR", GBNr)
                End If

                im.AddDataParameter("GBBEZ", GBBez)
                im.AddDataParameter("Anmerkung", GBAnmerkung)
                im.PerformInsert()


            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a plot without checking for it first; ExistsGST checks the same three key columns.
    ''' The plot's GBNR is set to kgnr, in line with InsertGrundbuch's fallback to KGNr. Failures
    ''' are only logged.
    ''' </summary>
    Private Sub InsertGST(ds As TORTERIODataSource, kgnr As String, gstnr As String, eznr As String, adresse As String, anmerkung As String)
        Try
            Dim im As New BLL.InsertUpateManager(ds, "LDB_TBLGrundstueck")
            im.AddDataParameter("KGNR", kgnr)
            im.AddDataParameter("GSTNR", gstnr)
            im.AddDataParameter("EZNR", eznr)
            im.AddDataParameter("GSTADR", adresse)
            im.AddDataParameter("GBNR", kgnr)
            im.AddDataParameter("ANMERKUNG", anmerkung)
            im.PerformInsert()


        Catch ex As Exception
            LogInfo("Fehler bei Einfügen eines Grundstücks " & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Plots are identified by KGNR, GSTNR and EZNR. Only the address, note and land-register
    ''' number are updated, and failures are only logged.
    ''' </summary>
    Private Sub UpdateGST(ds As TORTERIODataSource, kgnr As String, gstnr As String, eznr As String, adresse As String, anmerkung As String, GBNR As String)
        Try
            Dim im As New BLL.InsertUpateManager(ds, "LDB_TBLGrundstueck")
            im.AddWhereParameter("KGNR", kgnr)
            im.AddWhereParameter("GSTNR", gstnr)
            im.AddWhereParameter("EZNR", eznr)
            im.AddDataParameter("GSTADR", adresse)
            im.AddDataParameter("ANMERKUNG", anmerkung)
            im.AddDataParameter("gbnr", GBNR)
            im.PerformUpdate()


        Catch ex As Exception
            LogInfo("Fehler bei Einfügen(Grundstück) " & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Has no declared return type, so the count comparison returns a Boolean typed as Object.
    ''' Nothing arguments are queried as empty strings.
    ''' </summary>
    Public Shared Function ExistsGST(ds As TORTERIODataSource, kgnr As String, gstnr As String, eznr As String)
        Return ds.RunQuery("SELECT isnull(count(*),0) AS cnt FROM LDB_TBLGrundstueck WHERE KGNR=@kgnr AND GSTNR=@gstnr AND EZNR=@eznr",
                           ds.GetNewParameter("@kgnr", If(kgnr, String.Empty)),
                           ds.GetNewParameter("@gstnr", If(gstnr, String.Empty)),
                           ds.GetNewParameter("@eznr", If(eznr, String.Empty))).Rows(0)("cnt") > 0
    End Function
End Class
