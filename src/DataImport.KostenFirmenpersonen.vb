' Writes imported cost centres, cost shares and company or contact-person records to the database
' through InsertUpateManager. Cost shares are stamped with m_ImportDate when inserted or
' re-stamped. CleanUpBelegKosten deletes shares whose CHDAT is strictly older than the date it is
' given, so rows stamped with that same date survive a run. InsertUpdatePersdatenFromFirma finds a
' T_FMS_Person row by DZWK and PersType, then inserts or updates it and keeps its contact row in
' T_telvz_vwMitarbeiterErw in step. Both shared functions swallow every exception and return
' Nothing.
Imports TORTERIO.PM.Runtime.Services
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports System.Web
Imports System.Workflow.ComponentModel
Imports TORTERIO.Begehung.Core
Imports TORTERIO.FM.BLL
Imports TORTERIO.FM.DAL.DatabaseEntities

Partial Public Class DataImport
    Inherits Activity


    ''' <summary>
    ''' Every column except ID is optional: when the source table lacks it, DBNull is written. A
    ''' missing ID column makes dr("ID") throw.
    ''' </summary>
    Private Sub InsertKostenstelle(ds As TORTERIODataSource, dr As DataRow)
        Dim iu As TORTERIO.BLL.InsertUpateManager
        iu = New TORTERIO.BLL.InsertUpateManager(ds, "T_KOSTEN")
        iu.AddDataParameter("ID", dr("ID"))
        iu.AddDataParameter("UGROUP", If(dr.Table.Columns.Contains("UGROUP"), dr("UGROUP"), DBNull.Value))
        iu.AddDataParameter("OGROUP", If(dr.Table.Columns.Contains("OGROUP"), dr("OGROUP"), DBNull.Value))
        iu.AddDataParameter("NAME", If(dr.Table.Columns.Contains("NAME"), dr("NAME"), DBNull.Value))
        iu.AddDataParameter("VERWANTWORTLICHE", If(dr.Table.Columns.Contains("VERWANTWORTLICHE"), dr("VERWANTWORTLICHE"), DBNull.Value))
        iu.AddDataParameter("BESCHREIBUNG", If(dr.Table.Columns.Contains("BESCHREIBUNG"), dr("BESCHREIBUNG"), DBNull.Value))
        ' Accepts the umlaut spelling or the ASCII spelling GUELTIGAB and always writes to the
        ' umlaut column. The umlaut source wins when both exist, and DBNull is written when
        ' neither exists.
        If dr.Table.Columns.Contains("GÜLTIGAB") Then
            iu.AddDataParameter("GÜLTIGAB", If(dr.Table.Columns.Contains("GÜLTIGAB"), dr("GÜLTIGAB"), DBNull.Value))
        Else
            iu.AddDataParameter("GÜLTIGAB", If(dr.Table.Columns.Contains("GUELTIGAB"), dr("GUELTIGAB"), DBNull.Value))
        End If
        ' Same column fallback as for GÜLTIGAB.
        If dr.Table.Columns.Contains("GÜLTIGBIS") Then
            iu.AddDataParameter("GÜLTIGBIS", If(dr.Table.Columns.Contains("GÜLTIGBIS"), dr("GÜLTIGBIS"), DBNull.Value))
        Else
            iu.AddDataParameter("GÜLTIGBIS", If(dr.Table.Columns.Contains("GUELTIGBIS"), dr("GUELTIGBIS"), DBNull.Value))
        End If

        iu.AddDataParameter("BEREICH", If(dr.Table.Columns.Contains("BEREICH"), dr("BEREICH"), DBNull.Value))
        iu.PerformInsert()

    End Sub
    ''' <summary>
    ''' Creation and change dates both get m_ImportDate, so a new share passes a cleanup run that
    ''' uses the same import date; user ids are written as 0.
    ''' </summary>
    Private Sub InsertKostenmgmt(ds As TORTERIODataSource, kostenId As String, prozent As Integer, versionId As Integer, rkvId As String)

        Dim iu As TORTERIO.BLL.InsertUpateManager
        iu = New TORTERIO.BLL.InsertUpateManager(ds, "T_FM_BELEGKOSTEN")
        iu.AddDataParameter("RKV_ID", rkvId)
        iu.AddDataParameter("GEWERK_ID", 49)
        iu.AddDataParameter("KOSTEN_ID", kostenId)
        iu.AddDataParameter("PROZENT", prozent)
        iu.AddDataParameter("VERS_ID", versionId)
        iu.AddDataParameter("CRUID", 0)
        iu.AddDataParameter("CRDAT", m_ImportDate)
        iu.AddDataParameter("CHUID", 0)
        iu.AddDataParameter("CHDAT", m_ImportDate)
        iu.PerformInsert()

    End Sub

    ''' <summary>
    ''' Re-stamps an existing cost share with the import date so that CleanUpBelegKosten keeps it. A
    ''' ds that is not a TORTERIODataSource makes DirectCast throw.
    ''' </summary>
    Private Sub UpdateCHDAT_Kosten(ds As Object, rowId As Object)

        Dim iu As TORTERIO.BLL.InsertUpateManager

        iu = New TORTERIO.BLL.InsertUpateManager(DirectCast(ds, TORTERIODataSource), "T_FM_BELEGKOSTEN")

        iu.AddDataParameter("CHUID", 0)
        iu.AddDataParameter("CHDAT", m_ImportDate)
        ' The update is limited to the single row whose ID equals rowId.
        iu.AddWhereParameter("ID", rowId)

        iu.PerformUpdate()

    End Sub

    Private Sub CleanUpBelegKosten(ds As TORTERIODataSource, impDate As Date, berId As Integer)
        Dim sql As String

        ' berId is an Integer, so concatenating it yields only digits; the date goes in as a
        ' parameter. The comparison is strict: with an import at 10:00, a share stamped 09:00 by
        ' an earlier import is deleted, while one stamped 10:00 stays. Only versions of this area
        ' with nonzero Bestand are touched.
        sql = "delete from T_FM_BELEGKOSTEN where CHDAT < @impdat and VERS_ID in (select id from T_FM_VERSION where BER_ID = " & berId & " and Bestand <> 0)" & vbNewLine
        ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@impdat", impDate)})

    End Sub

    ''' <summary>
    ''' Has no declared type and no Return, so it always returns Nothing; any failure, including an
    ''' invalid PersType, is caught and dropped silently.
    ''' </summary>
    Public Shared Function InsertUpdatePersdatenFromFirma(ByVal ds As TORTERIODataSource, ByVal Ident As String, ByVal IdentNeu As String, ByVal PersType As String, ByVal Email As String, ByVal Fax As String, ByVal Klappe As String, ByVal Handy As String,
                                                          ByVal PLZ As String, ByVal Str As String, ByVal Ort As String, ByVal Firmenname As String, ByVal FirmenIDAnsprechID As Integer)
        Dim IdentCount As String = ""
        Dim vnam As String = ""
        Dim sql As String = ""
        Dim MitarbID As String = ""
        Try
            '#################  T_FMS_Person ##################

            If PersType = 10005 Then
                vnam = "Firma"
            ElseIf PersType = 10010 Then
                vnam = "FirmaAnsprechpartner"
            End If
            ' FirmenIDAnsprechID is an Integer and PersType has its quotes doubled before being
            ' placed in the SQL text.
            sql = "select  count(pnr) as cntpnr " &
                    "from T_FMS_Person where DZWK='" & FirmenIDAnsprechID & "' and  PersType ='" & Replace(PersType, "'", "''") & "'"
            ' IdentCount is a String, so the later comparisons with 0 convert it back to a number.
            IdentCount = ds.GetFirstRow(sql)("cntpnr")

            '''' Firma / Ansprechpartner    insert neuer Datensatz 
            If IdentCount = 0 Then
                MitarbID = TORTERIO.BLL.FMPerson.GetNextPNR(ds, 8)
                Dim iu As TORTERIO.BLL.InsertUpateManager
                iu = New TORTERIO.BLL.InsertUpateManager(ds, "t_fms_person")
                iu.AddDataParameter("pnr", MitarbID)
                iu.AddDataParameter("dvernr", 1)
                ' For a PersType other than these two values, no ident column is supplied.
                If PersType = 10005 Then
                    iu.AddDataParameter("ident", Ident)
                ElseIf PersType = 10010 Then
                    ' For example, Ident "Kontakt" with Firmenname "Nord" is stored as "Kontakt
                    ' (Firma: Nord)", while fnam keeps the plain "Kontakt".
                    iu.AddDataParameter("ident", Ident & " (Firma: " & Firmenname & ")")
                End If
                iu.AddDataParameter("fnam", Ident)
                iu.AddDataParameter("vnam", vnam)
                iu.AddDataParameter("perstype", PersType)
                iu.AddDataParameter("DZWK", FirmenIDAnsprechID)
                iu.AddDataParameter("plz", PLZ)
                iu.AddDataParameter("str", Str)
                iu.AddDataParameter("ort", Ort)
                iu.AddDataParameter("dstnr", "")
                iu.AddDataParameter("DSTNRK", "")
                iu.AddDataParameter("DSTNRZ", "")
                iu.AddDataParameter("DSTNRZK", "")
                ' These extra columns are filled only for the customer setting "DRARALIO".
                If PropertyService.Get(Of String)("RKVView.Costumer", "") = "DRARALIO" Then
                    iu.AddDataParameter("ATITK", "")
                    iu.AddDataParameter("ATITL", "")
                    iu.AddDataParameter("GEBDAT", "01.01.2000")
                    iu.AddDataParameter("BEXAUSM", "100")
                    iu.AddDataParameter("BEXARTK", "")
                    iu.AddDataParameter("ABWVON", "")
                    iu.AddDataParameter("ABWBIS", "")
                    iu.AddDataParameter("EINDAT", "")
                    iu.AddDataParameter("AUSDAT", "")
                    iu.AddDataParameter("PENSDT", "")
                End If
                ' On this path the contact row is always inserted, even when every contact field
                ' is empty.
                iu.PerformInsert()

                ''' ## insert t_telvz_vwMitarbeiterErw
                InsertUpdateTelvzMitarbeiterErw(ds, "I", MitarbID, Email, Fax, Klappe, Handy)

                ''' Firma / Ansprechpartner update 
            ElseIf IdentCount > 0 Then
                ' If several rows match, only the first pnr is used; the convert makes it a string
                ' for the later parameter and quoting.
                sql = "select  convert(nvarchar(max),pnr) as pnr from t_fms_person where DZWK='" & FirmenIDAnsprechID & "' and  PersType ='" & Replace(PersType, "'", "''") & "'"
                MitarbID = ds.GetFirstRow(sql)("pnr")
                sql = "update t_fms_person "
                If PersType = 10005 Then
                    ' The update writes IdentNeu, so the Ident argument plays no part in this
                    ' branch.
                    sql += "set ident =@identneu"
                ElseIf PersType = 10010 Then
                    sql += "set ident=@identneu + ' (Firma: ' + @firmenname + ')' "
                End If
                sql += ",FNAM =@identneu,PLZ =@plz ,[STR] =@str ,ORT=@ort" & vbNewLine
                sql += "where PNR=@pnr "
                sql += "and PersType =@perstype" & vbNewLine
                ' Nothing arguments are passed as empty strings, so the columns are cleared rather
                ' than set to NULL.
                ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@identneu", If(IdentNeu, "")),
                                          ds.GetNewParameter("@firmenname", If(Firmenname, "")),
                                          ds.GetNewParameter("@plz", If(PLZ, "")),
                                          ds.GetNewParameter("@str", If(Str, "")),
                                          ds.GetNewParameter("@ort", If(Ort, "")),
                                          ds.GetNewParameter("@pnr", If(MitarbID, "")),
                                          ds.GetNewParameter("@perstype", If(PersType, ""))})
                ''' ## update t_telvz_vwMitarbeiterErw

                sql = " select  count(*) as rowcnt from T_telvz_vwMitarbeiterErw where id='" & Replace(MitarbID, "'", "''") & "'"
                ' An existing contact row is updated. Without one, a row is inserted only when
                ' some field has text. In VB a Nothing string equals String.Empty, so Nothing
                ' counts as empty here.
                If ds.GetFirstRow(sql)("rowcnt") > 0 Then
                    InsertUpdateTelvzMitarbeiterErw(ds, "U", MitarbID, Email, Fax, Klappe, Handy)
                    ''' ## Anzahl = 0  insert neuer datensatz
                ElseIf Email <> String.Empty Or Fax <> String.Empty Or Klappe <> String.Empty Or Handy <> String.Empty Then
                    InsertUpdateTelvzMitarbeiterErw(ds, "I", MitarbID, Email, Fax, Klappe, Handy)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Only "I" and "U" do anything; any other value builds parameters and writes nothing.
    ''' abteilungsid is reset to an empty string in both modes.
    ''' </summary>
    Private Shared Function InsertUpdateTelvzMitarbeiterErw(ByVal ds As TORTERIODataSource, ByVal InsertOrUpdate As String, ByVal PNR As String, ByVal Email As String, ByVal Fax As String, ByVal Klappe As String, ByVal Handy As String)
        Try
            Dim iu As TORTERIO.BLL.InsertUpateManager
            iu = New TORTERIO.BLL.InsertUpateManager(ds, "T_telvz_vwMitarbeiterErw")
            iu.AddDataParameter("email", Email)
            iu.AddDataParameter("fax", Fax)
            iu.AddDataParameter("Klappe", Klappe)
            iu.AddDataParameter("handy", Handy)
            iu.AddDataParameter("abteilungsid", "")
            ' On insert the person number is a data column; on update it only selects the row and
            ' is not rewritten.
            If InsertOrUpdate = "I" Then
                iu.AddDataParameter("id", PNR)
                iu.PerformInsert()
            ElseIf InsertOrUpdate = "U" Then
                iu.AddWhereParameter("id", PNR)
                iu.PerformUpdate()
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
