' Shared helpers write usage sections to LDB_TBLBenuetzAbschn, entries to LDB_TBLEZ and usage
' types to LDB_TBLBenuetzArt, each through the given TORTERIODataSource and InsertUpateManager.
' Instance helpers maintain department, person occupancy, room, workplace and area rows, stamping
' each write with user 0 and m_ImportDate and logging to MailText. For the T_FM_BELEGPERS,
' T_FM_BELEGPERS_RAUM and T_FM_BELEGFLAECHE tables, the insert and update helpers set CHDAT to
' m_ImportDate. The CleanUp helpers then delete rows of versions with nonzero Bestand whose CHDAT
' is older than the date they receive, so rows not stamped since that date are removed. Room and
' desk numbers come from the current maxima per version, so they depend on rows written earlier in
' the same run.
Imports TORTERIO.XMLStructure

Partial Public Class DataImport
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Adds a new usage section for the kgnr, eznr and gstnr keys. The incoming abschnNr is
    ''' replaced by the next free number, and benArt is replaced by its numeric id from
    ''' AbfrageBenutzungsart, which may insert a new usage type first. Null keys are sent as empty
    ''' strings in the lookup but passed unchanged to the insert.
    ''' </summary>
    Public Shared Sub InsertGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String,
                                  ByVal gstnr As String, ByVal eznr As String, ByVal abschnNr As String,
                                  ByVal nunr As String, ByVal benArt As String, ByVal flaeche As Integer, ByVal g As String, ByVal vermessung As String, ByVal GBNR As String)
        ' Descending order puts the highest existing section number in the first row, which is the
        ' only row read below.
        Dim sqlQuery As String = "select * from LDB_TBLBenuetzAbschn where kgnr=@kgnr and eznr=@eznr and gstnr=@gstnr order by abschnnr desc"
        Dim dt As DataTable = ds.RunQuery(sqlQuery,
                                          ds.GetNewParameter("@kgnr", If(kgnr, "")),
                                          ds.GetNewParameter("@eznr", If(eznr, "")),
                                          ds.GetNewParameter("@gstnr", If(gstnr, "")))
        If dt.Rows.Count = 0 Then
            abschnNr = "00001"
        Else
            ' VB evaluates + before &, so the stored number is incremented first, then prefixed
            ' with four zeros and cut to the last five characters. For example, 7 becomes 8 and
            ' then "00008", and 123 becomes "0000124" and then "00124". A stored 99999 gives
            ' "0000100000" and then "00000".
            abschnNr = Microsoft.VisualBasic.Right("0000" & dt.Rows(0)("abschnnr") + 1, 5)
        End If
        ' The Integer id is stored back into the String parameter, so BENUETZARTNR receives the id
        ' rather than the name.
        benArt = AbfrageBenutzungsart(ds, benArt)
        Dim insert As New BLL.InsertUpateManager(ds, "LDB_TBLBenuetzAbschn")
        insert.AddDataParameter("KGNR", kgnr)
        insert.AddDataParameter("GSTNR", gstnr)
        insert.AddDataParameter("EZNR", eznr)
        insert.AddDataParameter("ABSCHNNR", abschnNr)
        insert.AddDataParameter("FLAECHE", flaeche)
        insert.AddDataParameter("NUNR", nunr)
        insert.AddDataParameter("BENUETZARTNR", benArt)
        insert.AddDataParameter("G", g)
        insert.AddDataParameter("VERMESSUNG", vermessung)
        insert.AddDataParameter("gbnr", GBNR)
        insert.PerformInsert()
    End Sub
    ''' <summary>
    ''' Changes the area, number, usage, G and survey columns of the one section identified by all
    ''' four key columns. Unlike the insert, benArt is written exactly as given, without a lookup
    ''' through AbfrageBenutzungsart, and GBNR is not touched.
    ''' </summary>
    Public Shared Sub UpdateGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String,
                                  ByVal eznr As String, ByVal abschnNr As String, ByVal nunr As String, ByVal benArt As String,
                                  ByVal flaeche As Integer, ByVal g As String, ByVal vermessung As String)
        Dim update As New BLL.InsertUpateManager(ds, "LDB_TBLBenuetzAbschn")
        update.AddWhereParameter("KGNR", kgnr)
        update.AddWhereParameter("GSTNR", gstnr)
        update.AddWhereParameter("EZNR", eznr)
        update.AddWhereParameter("ABSCHNNR", abschnNr)
        update.AddDataParameter("FLAECHE", flaeche)
        update.AddDataParameter("NUNR", nunr)
        update.AddDataParameter("BENUETZARTNR", benArt)
        update.AddDataParameter("G", g)
        update.AddDataParameter("VERMESSUNG", vermessung)
        update.PerformUpdate()
    End Sub
    Public Shared Sub DeleteGSTBenAbschn(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal gstnr As String, ByVal eznr As String, ByVal abschnNr As String)
        ' A null key is compared as an empty string, so it matches only rows stored with an empty
        ' value in that column.
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLBenuetzAbschn WHERE KGNR=@kgnr AND GSTNR=@gstnr AND EZNR=@eznr AND ABSCHNNR=@abschnnr",
                            ds.GetNewParameter("@kgnr", If(kgnr, "")),
                            ds.GetNewParameter("@gstnr", If(gstnr, "")),
                            ds.GetNewParameter("@eznr", If(eznr, "")),
                            ds.GetNewParameter("@abschnnr", If(abschnNr, "")))
    End Sub

    ''' <summary>
    ''' Inserts only when no row with the same gbnr and eznr exists, so repeated calls leave one row
    ''' and keep its existing description.
    ''' </summary>
    Public Shared Sub InsertEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String, ByVal bezeichnung As String)
        ' Any exception from the lookup or the insert is caught and dropped without logging, so
        ' the caller cannot tell whether a row was written.
        Try
            Dim sqlQuery As String = "select * from ldb_tblez where gbnr=@gbnr and eznr=@eznr "

            Dim dt As DataTable = ds.RunQuery(sqlQuery,
                                              ds.GetNewParameter("@gbnr", If(gbnr, "")),
                                              ds.GetNewParameter("@eznr", If(eznr, "")))
            If dt.Rows.Count = 0 Then
                Dim insert As New BLL.InsertUpateManager(ds, "LDB_TBLEZ")
                insert.AddDataParameter("GBNR", gbnr)
                insert.AddDataParameter("EZNR", eznr)
                insert.AddDataParameter("EZBEZ", bezeichnung)
                insert.PerformInsert()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Overwrites only the description of the entry keyed by gbnr and eznr.
    ''' </summary>
    Public Shared Sub UpdateEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String, ByVal bezeichnung As String)
        Dim update As New BLL.InsertUpateManager(ds, "LDB_TBLEZ")
        update.AddWhereParameter("GBNR", gbnr)
        update.AddWhereParameter("EZNR", eznr)
        update.AddDataParameter("EZBEZ", bezeichnung)
        update.PerformUpdate()
    End Sub
    Public Shared Sub DeleteEZ(ByVal ds As XMLStructure.TORTERIODataSource, ByVal gbnr As String, ByVal eznr As String)
        ds.ExcecuteNonQuery("DELETE FROM LDB_TBLEZ WHERE GBNR=@gbnr AND EZNR=@eznr",
                            ds.GetNewParameter("@gbnr", If(gbnr, "")),
                            ds.GetNewParameter("@eznr", If(eznr, "")))
    End Sub

    ''' <summary>
    ''' Returns True when at least one T_LIEG_ZUW_GRST row matches all three keys, with null keys
    ''' sent as empty strings.
    ''' </summary>
    Private Function ExistsLiegGRSTZuw(ByVal ds As XMLStructure.TORTERIODataSource, ByVal kgnr As String, ByVal eznr As String, ByVal gstnr As String) As Boolean
        Dim sqlQuery As String = "SELECT IsNull(Count(*),0) FROM T_LIEG_ZUW_GRST WHERE KGNR=@kgnr AND GSTNR=@gstnr AND EZNR=@eznr"
        If ds.GetValue(sqlQuery,
                       ds.GetNewParameter("@kgnr", If(kgnr, "")),
                       ds.GetNewParameter("@gstnr", If(gstnr, "")),
                       ds.GetNewParameter("@eznr", If(eznr, ""))) > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Resolves a usage-type name to its BENUETZARTNR and creates the type when the name is not
    ''' found. A new type gets the given text as both its long and short name, and an id one above
    ''' the current maximum. With a maximum of 12, the new type gets 13 and 13 is returned.
    ''' </summary>
    Public Shared Function AbfrageBenutzungsart(ByVal ds As XMLStructure.TORTERIODataSource, ByVal benArt As String) As Integer
        Dim sqlQuery As String = "select * from LDB_TBLBenuetzArt where BENUETZARTBEZ=@benart"
        Dim dt As DataTable = ds.RunQuery(sqlQuery,
                                          ds.GetNewParameter("@benart", If(benArt, "")))
        If dt.Rows.Count = 0 Then
            Dim insert As New BLL.InsertUpateManager(ds, "LDB_TBLBenuetzArt")
            insert.AddDataParameter("BENUETZARTBEZ", benArt)
            insert.AddDataParameter("BENUETZARTKURZBEZ", benArt)
            Dim maxValue = BLL.FMCommon.GetMaxAutoIDFromTable(ds, "LDB_TBLBenuetzArt", "BENUETZARTNR")
            maxValue += 1
            insert.AddDataParameter("BENUETZARTNR", maxValue)
            insert.PerformInsert()
            Return maxValue
        Else
            ' For an existing name, the id of the first matching row is returned.
            Return dt.Rows(0)("BENUETZARTNR")
        End If
    End Function

    ''' <summary>
    ''' Übernimmt wenn vorhanden die Spalten der definierten Views in die zugehörige Tabelle
    ''' Definition: select TABLENAME='Dbo.<Tabelle>',VIEWNAME='Dbo.<View>' in T_FMS_PROCEDURE
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="procedures"></param>
    Private Sub ImportCopyViewToTable(ByVal ds As XMLStructure.TORTERIODataSource, ByVal procedures As DataTable)
        LogInfo("Beginne ImportCopyViewToTable")
        'T_FMS_PROCEDURE Enthält SET TABLENAME='Dbo.TM_...",VIEWNAME='Dbo.VT_FMS....'
        Dim copyviews As DataTable
        ' The copy procedure runs only when the procedures table has a row whose name equals
        ' Import_CopyViewToTable. Each row it returns names one target TABLENAME and one source
        ' VIEWNAME.
        If procedures.Select("name='" & Import_CopyViewToTable & "'").Length > 0 Then
            copyviews = ds.ExcecuteProcedureQuery(Import_CopyViewToTable)
            For Each copyview In copyviews.Rows
                ' SELECT INTO creates the target table and fails if it already exists, so the
                ' table is dropped first, but only when it exists.
                ' The rebuilt table takes the view's columns.
                ds.ExcecuteNonQuery("IF OBJECT_ID('" & copyview("TABLENAME").ToString().Replace("'", "''") & "', 'U') IS NOT NULL DROP TABLE " & copyview("TABLENAME").ToString())
                ' Table and view names go into the SQL text exactly as they are stored; only the
                ' OBJECT_ID string literal above has its quotes doubled.
                ds.ExcecuteNonQuery("SELECT * INTO " & copyview("TABLENAME").ToString() & " FROM " & copyview("VIEWNAME"))
            Next
        End If
        LogInfo("Ende ImportCopyViewToTable")
    End Sub

    ''' <summary>
    ''' Appends one timestamped INFO line to MailText, so entries build up for the whole run in call
    ''' order.
    ''' </summary>
    Public Sub LogInfo(s As String)
        MailText += DateAndTime.Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbCrLf
    End Sub

    ''' <summary>
    ''' Appends an ERROR line and, when an exception is given, its full text directly after the line
    ''' break. That text gets no trailing line break, so the next entry continues on its last line.
    ''' </summary>
    Public Sub LogError(s As String, Optional ex As Exception = Nothing)
        MailText += DateAndTime.Now.ToString("yyyy.MM.dd HH:mm:ss") & ", ERROR: " & s & vbCrLf & If(ex Is Nothing, "", ex.ToString())
    End Sub


    ''' <summary>
    ''' Inserts a department from an import row. NAME, NAME_KURZ, NAME_LANG and RKV_ID must be
    ''' columns of the row. A missing DIREKTION column yields NULL, and a missing KOPF column yields
    ''' 5000.
    ''' </summary>
    Private Sub InsertAbteilung(ds As XMLStructure.TORTERIODataSource, dr As System.Data.DataRow)
        Dim ip = New BLL.InsertUpateManager(ds, "T_FM_ABTEILUNG")
        ip.AddDataParameter("NAME", dr("NAME"))
        ip.AddDataParameter("NAME_KURZ", dr("NAME_KURZ"))
        ip.AddDataParameter("NAME_LANG", dr("NAME_LANG"))

        ip.AddDataParameter("DIREKTION", If(dr.Table.Columns.Contains("DIREKTION"), dr("DIREKTION"), DBNull.Value))
        ip.AddDataParameter("KOPF", If(dr.Table.Columns.Contains("KOPF"), dr("KOPF"), 5000))

        ip.AddDataParameter("RKV_ID", dr("RKV_ID"))
        ip.AddDataParameter("CRUID", 0)
        ip.AddDataParameter("CRDAT", m_ImportDate)
        ip.AddDataParameter("CHUID", 0)
        ip.AddDataParameter("CHDAT", m_ImportDate)
        ip.PerformInsert()
    End Sub

    Private Function SelectAbteilung(ds As XMLStructure.TORTERIODataSource, name As String, rkv_id As String) As Object
        ' LEFT cuts the stored RKV_ID to the length of the argument, so any id starting with
        ' rkv_id matches. For example, with "AB" both "AB01" and "AB02" qualify, and ordering by
        ' RKV_ID picks "AB01". The value from GetValue is returned unchanged as Object.
        Dim sqlQuery As String = "SELECT TOP 1 * FROM T_FM_ABTEILUNG WHERE NAME=@name and LEFT(RKV_ID,len(@rkv_id))=@rkv_ID order by RKV_ID"
        Return ds.GetValue(sqlQuery,
                           ds.GetNewParameter("@name", name),
                           ds.GetNewParameter("@rkv_id", rkv_id))
    End Function

    ''' <summary>
    ''' The column name comes from the caller. CHDAT is restamped with the import date together with
    ''' the filter value.
    ''' </summary>
    Private Sub UpdateAbteilungFilter(ds As XMLStructure.TORTERIODataSource, abtId As Integer, filterCol As String, filter As String)
        Dim up = New BLL.InsertUpateManager(ds, "T_FM_ABTEILUNG")
        up.AddDataParameter(filterCol, filter)
        up.AddDataParameter("CHUID", 0)
        up.AddDataParameter("CHDAT", m_ImportDate)

        up.AddWhereParameter("ID", abtId)
        up.PerformUpdate()
    End Sub


    ''' <summary>
    ''' Returns each person row of versions with nonzero Bestand, joined to its room row on version
    ''' and room number. RAUM_ID carries the room's RKV_ID and ROW_ID_RAUM its row id, which
    ''' UpdateCHDAT_DB uses to restamp the room. Persons without a matching room row are dropped by
    ''' the inner join.
    ''' </summary>
    Private Function SelectBelegpersBestand(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sqlQuery As String
        sqlQuery = "select db.*,dbr.RKV_ID AS RAUM_ID,dbr.ROW_ID as ROW_ID_RAUM from t_fm_belegpers as db" & vbCrLf
        sqlQuery &= "inner join T_FM_BELEGPERS_RAUM as dbr on db.VERSION_ID = dbr.VERSION_ID and db.RAUMNR = dbr.RAUMNR" & vbCrLf
        sqlQuery &= "inner join T_FM_VERSION as v on db.VERSION_ID = v.ID" & vbCrLf
        sqlQuery &= "where v.Bestand <> 0" & vbCrLf

        Return ds.RunQuery(sqlQuery)
    End Function
    ''' <summary>
    ''' Reuses the room number already held by rkv_id in this version. Otherwise it returns one
    ''' above the version's highest room number, or 1 for a version with no rooms. For example, an
    ''' unknown rkv_id in a version whose highest room is 4 gets 5.
    ''' </summary>
    Private Function SelectNextOrExistingRaumNr(ds As XMLStructure.TORTERIODataSource, versionId As Integer, rkv_id As String) As Integer
        Dim maxRaumNr As Object = ds.GetValue("select raumnr from T_FM_BELEGPERS_RAUM where VERSION_ID=@versionid and RKV_ID = @rkvid",
                                              ds.GetNewParameter("@versionid", versionId),
                                              ds.GetNewParameter("@rkvid", rkv_id))

        If IsDBNull(maxRaumNr) OrElse maxRaumNr Is Nothing Then
            maxRaumNr = ds.GetValue("select max(raumnr) from T_FM_BELEGPERS_RAUM where VERSION_ID=@versionid",
                                    ds.GetNewParameter("@versionid", versionId))
            If IsDBNull(maxRaumNr) OrElse maxRaumNr Is Nothing Then
                maxRaumNr = 1
            Else
                maxRaumNr += 1
            End If
        End If

        Return maxRaumNr
    End Function
    ''' <summary>
    ''' Returns one above the highest desk in the room, or 1 when the room has no desk yet.
    ''' </summary>
    Private Function SelectNextDeskNr(ds As XMLStructure.TORTERIODataSource, versionId As Integer, raumNr As Integer) As Integer
        Dim maxDeskNr As Object = ds.GetValue("select max(desk) from T_FM_BELEGPERS where VERSION_ID = @versionid and RAUMNR = @raumnr",
                                              ds.GetNewParameter("@versionid", versionId),
                                              ds.GetNewParameter("@raumnr", raumNr))

        If IsDBNull(maxDeskNr) OrElse maxDeskNr Is Nothing Then
            maxDeskNr = 1
        Else
            maxDeskNr += 1
        End If

        Return maxDeskNr
    End Function
    ''' <summary>
    ''' Unlike SelectNextDeskNr, NULL is first replaced by 1 and then 1 is added, so an empty room
    ''' yields 2. A room whose highest desk is 3 yields 4 in both methods.
    ''' </summary>
    Private Function SelectDeskNr(ds As XMLStructure.TORTERIODataSource, versionId As Integer, raumNr As Integer) As Integer
        Dim maxDeskNr As Object = ds.GetValue("select max(desk) from T_FM_BELEGPERS where VERSION_ID = @versionid and RAUMNR = @raumnr",
                                              ds.GetNewParameter("@versionid", versionId),
                                              ds.GetNewParameter("@raumnr", raumNr))

        If IsDBNull(maxDeskNr) OrElse maxDeskNr Is Nothing Then
            maxDeskNr = 1
        End If

        Return maxDeskNr + 1
    End Function
    ''' <summary>
    ''' Inserts a person at room raumNr and desk desk, taking IDENT, the names and both DSTNR codes
    ''' from the matching T_FMS_PERSON row. A person not found there is only logged, and nothing is
    ''' written. Optional import columns default to an empty string or NULL when absent.
    ''' </summary>
    Private Sub InsertBelegpers(ds As XMLStructure.TORTERIODataSource, versionId As Integer, abtId As Integer, raumNr As Integer, desk As Integer, dr As System.Data.DataRow)
        Dim fmsDr = SelectFMSRow(ds, dr("PNR"), dr("DVERNR"))
        If Not fmsDr Is Nothing Then
            Dim ip = New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS")

            ip.AddDataParameter("VERSION_ID", versionId)
            ip.AddDataParameter("ABT_ID", abtId)

            ip.AddDataParameter("PNR", dr("PNR"))
            ip.AddDataParameter("DVERNR", dr("DVERNR"))
            ip.AddDataParameter("IDENT", fmsDr("IDENT").ToString().Trim())
            ip.AddDataParameter("APFREI", 0)

            ip.AddDataParameter("UABTEILUNG", If(dr.Table.Columns.Contains("UABTEILUNG"), dr("UABTEILUNG"), ""))
            ip.AddDataParameter("FUNKTION", If(dr.Table.Columns.Contains("FUNKTION"), dr("FUNKTION"), ""))
            ip.AddDataParameter("BEMERKUNG", If(dr.Table.Columns.Contains("BEMERKUNG"), dr("BEMERKUNG"), ""))
            ip.AddDataParameter("KOSTEN_ID", If(dr.Table.Columns.Contains("KOSTEN_ID"), dr("KOSTEN_ID"), DBNull.Value))
            ip.AddDataParameter("AP_BEL_PROZ", If(dr.Table.Columns.Contains("AP_BEL_PROZ"), dr("AP_BEL_PROZ"), DBNull.Value))

            ip.AddDataParameter("RAUMNR", raumNr)
            ip.AddDataParameter("DESK", desk)

            ip.AddDataParameter("FNAM", fmsDr("FNAM").ToString().Trim())
            ip.AddDataParameter("VNAM", fmsDr("VNAM").ToString().Trim())
            ip.AddDataParameter("IPA_PNR", fmsDr("PNR"))
            ip.AddDataParameter("IPA_DVERNR", fmsDr("DVERNR"))

            ip.AddDataParameter("IPA_DSTNRK", fmsDr("DSTNRK").ToString().Trim())
            ip.AddDataParameter("IPA_DSTNRZK", fmsDr("DSTNRZK").ToString().Trim())

            'FM-435 RKV_ID (gekürzt wenn > 10) übernehmen
            ip.AddDataParameter("RKV_ID", Microsoft.VisualBasic.Left(dr("RKV_ID"), 10))
            ip.AddDataParameter("RKV_LEN", 10)

            ip.AddDataParameter("CRUID", 0)
            ip.AddDataParameter("CRDAT", m_ImportDate)
            ip.AddDataParameter("CHUID", 0)
            ip.AddDataParameter("CHDAT", m_ImportDate)
            ip.PerformInsert()

            '2021-12-15 T_FM_BELEGPERS_Raum hinzugefügt
            'Raumnr darf Immer neu sein, da sonst die update- / delete Logik nicht funktioniert
            'raumNr wurde bereits in raumNr = SelectNextOrExistingRaumNr von SelectNextOrExistingRaumNr verwendet
            'Eine neue Raumnr würde besagen das bei jeder Person ein neuer Raum angelegt wird. Dem ist aber nicht so
            Dim existsRaumNr As Object = ds.GetValue("SELECT RAUMNR FROM T_FM_BELEGPERS_RAUM WHERE VERSION_ID=" & versionId & " AND RAUMNR=" & raumNr)
            ' The room row is created only once per version and room number, so persons placed in
            ' the same room share one row. That row keeps the untruncated RKV_ID of the first
            ' person inserted there.
            If IsDBNull(existsRaumNr) OrElse existsRaumNr Is Nothing Then
                Dim ipRaumnr As New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS_RAUM")
                ipRaumnr.AddDataParameter("VERSION_ID", versionId)
                ipRaumnr.AddDataParameter("RAUMNR", raumNr)
                ipRaumnr.AddDataParameter("RKV_ID", dr("RKV_ID"))
                ' RAUMTYP 0 is the type row that InsertDefaultRaumtyp creates when it is missing.
                ipRaumnr.AddDataParameter("RAUMTYP", 0)
                ipRaumnr.AddDataParameter("CRUID", 0)
                ipRaumnr.AddDataParameter("CRDAT", m_ImportDate)
                ipRaumnr.AddDataParameter("CHUID", 0)
                ipRaumnr.AddDataParameter("CHDAT", m_ImportDate)
                ipRaumnr.PerformInsert()
            End If
        Else
            LogInfo("Person ist nicht in der T_FMS_PERSON enthalten (" & dr("pnr") & ")")
        End If
    End Sub
    ''' <summary>
    ''' Refreshes an existing person row from current T_FMS_PERSON data plus the given department
    ''' and desk; version, room and RKV_ID stay unchanged. Setting CHDAT to the import date keeps
    ''' the row from being deleted by CleanUpBelegpers when that runs with the same date.
    ''' </summary>
    Private Sub UpdateBelegpers(ds As XMLStructure.TORTERIODataSource, rowId As Integer, abtId As Integer, drFMS As DataRow, desk As Integer)
        Dim up = New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS")
        up.AddDataParameter("ABT_ID", abtId)
        up.AddDataParameter("IDENT", drFMS("IDENT").ToString().Trim())
        up.AddDataParameter("FNAM", drFMS("FNAM").ToString().Trim())
        up.AddDataParameter("VNAM", drFMS("VNAM").ToString().Trim())
        up.AddDataParameter("IPA_DSTNRK", drFMS("DSTNRK").ToString().Trim())
        up.AddDataParameter("IPA_DSTNRZK", drFMS("DSTNRZK").ToString().Trim())
        up.AddDataParameter("DESK", desk)

        up.AddDataParameter("CHUID", 0)
        up.AddDataParameter("CHDAT", m_ImportDate)
        up.AddWhereParameter("ROW_ID", rowId)
        up.PerformUpdate()
    End Sub
    Private Sub CleanUpBelegpers(ds As XMLStructure.TORTERIODataSource, impDate As DateTime)
        Dim sqlQuery = "delete from T_FM_BELEGPERS where CHDAT < @impdat and VERSION_ID in (select id from T_FM_VERSION where BER_ID = 2 and Bestand <> 0)" & vbCrLf
        If Not String.IsNullOrWhiteSpace(ImportDetailbelegungDontDelete) Then
            ' ImportDetailbelegungDontDelete is pasted in as the body of an IN list, so it must
            ' already be a comma-separated list of quoted ids such as 'A1','B2'.
            sqlQuery &= "and rkv_id not in (" & ImportDetailbelegungDontDelete & ")"
        End If
        sqlQuery &= "delete from T_FM_BELEGPERS_RAUM where CHDAT < @impdat and VERSION_ID in (select id from T_FM_VERSION where BER_ID = 2 and Bestand <> 0)" & vbCrLf
        If Not String.IsNullOrWhiteSpace(ImportDetailbelegungDontDelete) Then
            ' Person rows store at most ten characters of RKV_ID while room rows store it in full,
            ' so the room check compares the first ten characters against the same list.
            sqlQuery &= "and left(rkv_id,10) not in (" & ImportDetailbelegungDontDelete & ")"
        End If
        ds.ExcecuteNonQuery(sqlQuery,
                            ds.GetNewParameter("@impdat", impDate))

    End Sub

    ''' <summary>
    ''' Adds a workplace row for the room and desk unless one with the same rkv_id_ap already exists
    ''' there in this version, so repeated imports do not duplicate it.
    ''' </summary>
    Private Sub InsertBelegpersAP(ds As XMLStructure.TORTERIODataSource, versionId As Integer, raumNr As Integer, desk As Integer, dr As System.Data.DataRow)
        Dim sqlQuery = "select autoid from T_FM_BELEGPERS_AP where ap_rkv_id = @aprkvid" & vbCrLf
        sqlQuery &= " and VERSIONID=" & versionId & " and raumnummer=" & raumNr & " and tischnummer=" & desk
        Dim dtAP = ds.RunQuery(sqlQuery,
                               ds.GetNewParameter("@aprkvid", dr("rkv_id_ap").ToString()))
        If dtAP.Rows.Count = 0 Then
            Dim ip = New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS_AP")
            ip.AddDataParameter("VERSIONID", versionId)
            ip.AddDataParameter("AP_rkv_id", dr("rkv_id_ap"))

            ip.AddDataParameter("raumnummer", raumNr)
            ip.AddDataParameter("tischnummer", desk)

            ip.AddDataParameter("CRUID", 0)
            ip.AddDataParameter("CRDAT", m_ImportDate)
            ip.AddDataParameter("CHUID", 0)
            ip.AddDataParameter("CHDAT", m_ImportDate)
            ip.PerformInsert()
        End If
    End Sub


    ''' <summary>
    ''' Lists each distinct combination of department and the two DSTNR codes among person rows of
    ''' BER_ID 2 versions with nonzero Bestand. Rows with an ABT_ID of 0 or below are skipped.
    ''' </summary>
    Private Function SelectDSTNRSFromBelegpers(ds As XMLStructure.TORTERIODataSource) As DataTable
        Dim sqlQuery As String
        sqlQuery = "Select abt_id, ipa_dstnrk, ipa_dstnrzk from T_FM_BELEGPERS" & vbCrLf
        sqlQuery &= "where VERSION_ID In (Select id from T_FM_VERSION where BER_ID = 2 And Bestand <> 0) And ABT_ID > 0" & vbCrLf
        sqlQuery &= "group by abt_id, ipa_dstnrk, ipa_dstnrzk" & vbCrLf

        Return ds.RunQuery(sqlQuery)
    End Function

    ''' <summary>
    ''' Only restamps the person row and its room row, so both survive the next CleanUpBelegpers.
    ''' The untyped parameters are resolved at run time.
    ''' </summary>
    Private Sub UpdateCHDAT_DB(ds, rowIdBeleg, rowIdRaum)
        Dim up_belegpers = New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS")
        up_belegpers.AddDataParameter("CHUID", 0)
        up_belegpers.AddDataParameter("CHDAT", m_ImportDate)
        up_belegpers.AddWhereParameter("ROW_ID", rowIdBeleg)
        up_belegpers.PerformUpdate()

        Dim up_belegpers_raum = New BLL.InsertUpateManager(ds, "T_FM_BELEGPERS_RAUM")
        up_belegpers_raum.AddDataParameter("CHUID", 0)
        up_belegpers_raum.AddDataParameter("CHDAT", m_ImportDate)
        up_belegpers_raum.AddWhereParameter("ROW_ID", rowIdRaum)
        up_belegpers_raum.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Returns the first T_FMS_PERSON row for PNR and DVERNR, or Nothing when there is none.
    ''' </summary>
    Private Function SelectFMSRow(ds As XMLStructure.TORTERIODataSource, pnr As String, dvernr As String) As DataRow
        Dim dt = ds.RunQuery("Select * FROM T_FMS_PERSON WHERE PNR=@pnr And DVERNR=@dvernr",
                       ds.GetNewParameter("@pnr", pnr),
                       ds.GetNewParameter("@dvernr", dvernr))

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates room type 0 only when no row with that id exists, so the call can run on every
    ''' import.
    ''' </summary>
    Private Sub InsertDefaultRaumtyp(ds As XMLStructure.TORTERIODataSource)
        Dim sqlQuery As String = "If (Select count(*) from T_FM_RAUMTYP where id= 0)=0" & vbCrLf
        sqlQuery &= vbTab & "insert into T_FM_RAUMTYP (ID,KOPF,NAME,M2) VALUES (0,5000,'Standardraum',1)"
        ds.ExcecuteNonQuery(sqlQuery)
    End Sub

    ''' <summary>
    ''' Records department abtId as the occupant of rkvId with BER_ID 1, storing the department id
    ''' in BELEG_ID. GEWERK_ID is fixed at 49.
    ''' </summary>
    Private Sub InsertGrobbelegung(ds As XMLStructure.TORTERIODataSource, abtId As Integer, versionId As Integer, rkvId As String)
        Dim ip = New BLL.InsertUpateManager(ds, "T_FM_BELEGFLAECHE")
        ip.AddDataParameter("RKV_ID", rkvId)
        ip.AddDataParameter("GEWERK_ID", 49)
        ip.AddDataParameter("BER_ID", 1)
        ip.AddDataParameter("BELEG_ID", abtId)
        ip.AddDataParameter("VERS_ID", versionId)
        ip.AddDataParameter("CRUID", 0)
        ip.AddDataParameter("CRDAT", m_ImportDate)
        ip.AddDataParameter("CHUID", 0)
        ip.AddDataParameter("CHDAT", m_ImportDate)
        ip.PerformInsert()
    End Sub

    ''' <summary>
    ''' Restamps one area row with the import date so CleanUpBelegFlaeche keeps it.
    ''' </summary>
    Private Sub UpdateCHDAT_BELFL(ds, rowId)
        Dim up_belegflaeche = New BLL.InsertUpateManager(ds, "T_FM_BELEGFLAECHE")
        up_belegflaeche.AddDataParameter("CHUID", 0)
        up_belegflaeche.AddDataParameter("CHDAT", m_ImportDate)
        up_belegflaeche.AddWhereParameter("ROW_ID", rowId)
        up_belegflaeche.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Removes area rows of versions with BER_ID berId and nonzero Bestand whose CHDAT is before
    ''' impDate. berId is concatenated into the SQL text, while impDate is passed as a parameter.
    ''' </summary>
    Private Sub CleanUpBelegFlaeche(ds As XMLStructure.TORTERIODataSource, impDate As DateTime, berId As Integer)
        Dim sqlQuery = "delete from T_FM_BELEGFLAECHE where CHDAT < @impdat and VERS_ID in (select id from T_FM_VERSION where BER_ID = " & berId & " and Bestand <> 0)" & vbCrLf
        ds.ExcecuteNonQuery(sqlQuery,
                            ds.GetNewParameter("@impdat", impDate))
    End Sub

    ''' <summary>
    ''' Uses the same row layout as InsertGrobbelegung, but with BER_ID 3 and flnutzid stored in
    ''' BELEG_ID.
    ''' </summary>
    Private Sub InsertFlaechenmgmt(ds As XMLStructure.TORTERIODataSource, flnutzid As Integer, versionId As Integer, rkvId As String)
        Dim ip = New BLL.InsertUpateManager(ds, "T_FM_BELEGFLAECHE")
        ip.AddDataParameter("RKV_ID", rkvId)
        ip.AddDataParameter("GEWERK_ID", 49)
        ip.AddDataParameter("BER_ID", 3)
        ip.AddDataParameter("BELEG_ID", flnutzid)
        ip.AddDataParameter("VERS_ID", versionId)
        ip.AddDataParameter("CRUID", 0)
        ip.AddDataParameter("CRDAT", m_ImportDate)
        ip.AddDataParameter("CHUID", 0)
        ip.AddDataParameter("CHDAT", m_ImportDate)
        ip.PerformInsert()
    End Sub

End Class
