' Stand-in for the host platform's look-ups behind the rights, environment, waste and property-report
' cycles (TORTERIO.BLL.FMCommon, FMAbfallLayer and the event parameters AbfallEingabe, LIGInvEingabe,
' Termin.ZuID). Each asks the data source it is handed for the matching rows. Tables:
' T_FMS_PERSON (PNR, IDENT, ORGBEZ, ABT_ID, DSTNRZK, DSTNRZK_ALT, ABWVON, ABWBIS, AUSDAT, PENSDT),
' ixuser (ID, PNR), T_DIENSTSTELLE (ABT_ID, AbtNameKurz, NAME, AbtNameLang, EMAIL), T_RECHTE (PNR,
' Description), T_FM_PERSONZUWEISUNG (RKV_ID, GRUPPE, PNR), T_UWM_ITEM (ID, CLOSED, ACTIVE,
' FREIGEGEBEN, UMSETZUNG, CATALOG_ID), T_UWM_VERANTWORTUNG (ZU_ID, PNR, VERANTWORTLICH),
' T_UWM_QUITTUNG (ZU_ID, PNR), T_UWM_VERWALTER (CATALOG_ID, ROLLE, PNR), T_ABFALL_EINGABE (RKV_ID,
' JAHR, CLOSED, BEAUFTRAGTER), T_LIGINV_EINGABE (RKV_ID, JAHR, QUARTAL, CLOSED, BEAUFTRAGTER) and
' the events of T_PM_EVENT.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        Private Shared Function Flag(row As DataRow, column As String) As Boolean
            Return row IsNot Nothing AndAlso row.Table.Columns.Contains(column) AndAlso IsTrue(row(column))
        End Function

        Private Shared Function Text(row As DataRow, column As String) As String
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) Then Return String.Empty
            Return Convert.ToString(row(column))
        End Function

        Private Shared Function PnrList(rows As IEnumerable(Of DataRow)) As String
            Return String.Join(";", rows.Select(Function(r) Convert.ToString(r("PNR"))).Distinct())
        End Function

        ' ---- persons and departments ----
        Public Shared Function PersonInixUser(ds As TORTERIODataSource, pnr As String) As Boolean
            Return RowsWhere(ds, "ixuser", "PNR", pnr).Any()
        End Function

        Public Shared Function GetIdentFromPNR(ds As TORTERIODataSource, pnr As String) As String
            Return Text(GetPerson(ds, pnr), "IDENT")
        End Function

        ''' <summary>The departments of the ";"-separated PNRs, as a ";" list.</summary>
        Public Shared Function GetAbtIdFromPNR(ds As TORTERIODataSource, pnrs As String) As String
            Return String.Join(";", If(pnrs, "").Split(";"c).Where(Function(p) p <> "").Select(Function(p) Text(GetPerson(ds, p), "ABT_ID")).Where(Function(a) a <> "").Distinct())
        End Function

        Public Shared Function GetDienststelleNameFromAbtId(ds As TORTERIODataSource, abtId As String) As String
            Return Text(RowsWhere(ds, "T_DIENSTSTELLE", "ABT_ID", abtId).FirstOrDefault(), "NAME")
        End Function

        Public Shared Function GetDienststelleLongNameFromAbtId(ds As TORTERIODataSource, abtId As String) As String
            Return Text(RowsWhere(ds, "T_DIENSTSTELLE", "ABT_ID", abtId).FirstOrDefault(), "AbtNameLang")
        End Function

        Public Shared Function GetDSTbyShortName(ds As TORTERIODataSource, shortName As String) As DataRow
            Return RowsWhere(ds, "T_DIENSTSTELLE", "AbtNameKurz", shortName).FirstOrDefault()
        End Function

        ''' <summary>Whether the person's department code differs from the one recorded before.</summary>
        Public Shared Function GetDSTNRZKChanged(ds As TORTERIODataSource, pnr As String) As Boolean
            Dim person = GetPerson(ds, pnr)
            Return Text(person, "DSTNRZK_ALT") <> "" AndAlso Text(person, "DSTNRZK") <> Text(person, "DSTNRZK_ALT")
        End Function

        Public Shared Function GetRightsByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Return ds.RunQuery("SELECT PNR, Description FROM T_RECHTE WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
        End Function

        ''' <summary>The properties (Name) the person is assigned to.</summary>
        Public Shared Function GetProjectsByPNR(ds As TORTERIODataSource, pnr As String) As DataTable
            Dim result As New DataTable("Projects")
            result.Columns.Add("Name")
            For Each rkvId In RowsWhere(ds, "T_FM_PERSONZUWEISUNG", "PNR", pnr).Select(Function(r) Convert.ToString(r("RKV_ID"))).Distinct()
                result.Rows.Add(FMLiegenschaftsLayer.GetLiegDaten(ds, rkvId, True, False))
            Next
            Return result
        End Function

        ' ---- environmental management ----
        Private Shared Function UwmItem(ds As TORTERIODataSource, zuId As Integer) As DataRow
            Return RowsWhere(ds, "T_UWM_ITEM", "ID", zuId).FirstOrDefault()
        End Function

        Public Shared Function UwmItemClosed(ds As TORTERIODataSource, zuId As Integer, katalog As Boolean) As Boolean
            Return Flag(UwmItem(ds, zuId), "CLOSED")
        End Function

        Public Shared Function UwmRRItemActive(ds As TORTERIODataSource, zuId As Integer) As Boolean
            Return Flag(UwmItem(ds, zuId), "ACTIVE")
        End Function

        Public Shared Function UwmRRItemFreigegeben(ds As TORTERIODataSource, zuId As Integer) As Boolean
            Return Flag(UwmItem(ds, zuId), "FREIGEGEBEN")
        End Function

        Public Shared Function GetUmwUmsetzung(ds As TORTERIODataSource, zuId As Integer) As String
            Return Text(UwmItem(ds, zuId), "UMSETZUNG")
        End Function

        Public Shared Function GetUmwCatalogID(ds As TORTERIODataSource, zuId As Integer) As Integer
            Return CInt(Val(Text(UwmItem(ds, zuId), "CATALOG_ID")))
        End Function

        ''' <summary>The responsibles (verantwortlich True) or the handlers (False) of the item.</summary>
        Public Shared Function GetCatVerantwortung(ds As TORTERIODataSource, zuId As Integer, verantwortlich As Boolean) As String
            Return PnrList(RowsWhere(ds, "T_UWM_VERANTWORTUNG", "ZU_ID", zuId, "VERANTWORTLICH", verantwortlich))
        End Function

        Public Shared Function GetBearbeiterQuittiert(ds As TORTERIODataSource, zuId As Integer) As List(Of String)
            Return RowsWhere(ds, "T_UWM_QUITTUNG", "ZU_ID", zuId).Select(Function(r) Convert.ToString(r("PNR"))).ToList()
        End Function

        Public Shared Function GetVerwalter(ds As TORTERIODataSource, catalogId As Integer, rolle As Integer) As String
            Return PnrList(RowsWhere(ds, "T_UWM_VERWALTER", "CATALOG_ID", catalogId, "ROLLE", rolle))
        End Function

        ' ---- waste and property-report submissions ----
        Public Shared Function AbfallSubClosed(ds As TORTERIODataSource, rkvId As String, year As Integer) As Boolean
            Return FMAbfallLayer.SubmissionClosed(ds, rkvId, year)
        End Function

        Public Shared Function AbfallEventExistsForSubmission(ds As TORTERIODataSource, rkvId As String, year As Integer) As Boolean
            Return SubmissionEventExists(ds, "Abfall", rkvId, New AbfallEingabe(rkvId, year))
        End Function

        Public Shared Function ImmoReportsEventExistsForSubmission(ds As TORTERIODataSource, rkvId As String, year As Integer, quartal As Integer) As Boolean
            Return SubmissionEventExists(ds, "ImmoReports", rkvId, New LIGInvEingabe(rkvId, year, quartal))
        End Function

        ''' <summary>Whether a Submission event of the area exists for the sender with this parameter.</summary>
        Private Shared Function SubmissionEventExists(ds As TORTERIODataSource, bereich As String, rkvId As String, param As Object) As Boolean
            Dim xml As New IO.StringWriter()
            Call New Xml.Serialization.XmlSerializer(param.GetType()).Serialize(xml, param)
            Dim wanted = XElement.Parse(xml.ToString()).Elements().Select(Function(e) e.Name.LocalName & "=" & e.Value).ToList()
            Return RowsWhere(ds, "T_PM_EVENT", "Bereich", bereich, "SubBereich", "Submission", "EventSenderId", rkvId).Any(
                Function(r) Text(r, "EventParam") <> "" AndAlso XElement.Parse(Text(r, "EventParam")).Elements().Select(Function(e) e.Name.LocalName & "=" & e.Value).SequenceEqual(wanted))
        End Function

        Public Shared Function InventSubClosed(ds As TORTERIODataSource, rkvId As String, year As Integer, quartal As Integer) As Boolean
            Return Flag(RowsWhere(ds, "T_LIGINV_EINGABE", "RKV_ID", rkvId, "JAHR", year, "QUARTAL", quartal).FirstOrDefault(), "CLOSED")
        End Function

        Public Shared Function GetLIGInvBeauftragter(ds As TORTERIODataSource, rkvId As String, year As Integer, quartal As Integer) As Object
            Return Text(RowsWhere(ds, "T_LIGINV_EINGABE", "RKV_ID", rkvId, "JAHR", year, "QUARTAL", quartal).FirstOrDefault(), "BEAUFTRAGTER")
        End Function
    End Class

    Partial Public Class FMAbfallLayer
        Public Shared Function SubmissionClosed(ds As TORTERIODataSource, rkvId As String, year As Integer) As Boolean
            Return FMCommon.GetAbfallEingabe(ds, rkvId, year, "CLOSED") = "true"
        End Function

        ''' <summary>The waste officer of the property (of its latest submission row).</summary>
        Public Shared Function GetBeauftragterFromRKVId(ds As TORTERIODataSource, rkvId As String) As String
            Return FMCommon.GetAbfallEingabe(ds, rkvId, Nothing, "BEAUFTRAGTER")
        End Function
    End Class

    Partial Public Class FMCommon
        Friend Shared Function GetAbfallEingabe(ds As TORTERIODataSource, rkvId As String, year As Integer?, column As String) As String
            Dim rows = If(year.HasValue, RowsWhere(ds, "T_ABFALL_EINGABE", "RKV_ID", rkvId, "JAHR", year.Value), RowsWhere(ds, "T_ABFALL_EINGABE", "RKV_ID", rkvId))
            Dim row = rows.OrderByDescending(Function(r) Val(Text(r, "JAHR"))).FirstOrDefault()
            If column = "CLOSED" Then Return If(Flag(row, column), "true", "false")
            Return Text(row, column)
        End Function
    End Class

    ''' <summary>Event parameter of a waste-data submission.</summary>
    Partial Public Class AbfallEingabe
        Public Property RkvId As String
        Public Property Year As Integer

        Public Sub New()
        End Sub

        Public Sub New(rkvId As String, year As Integer)
            Me.RkvId = rkvId
            Me.Year = year
        End Sub
    End Class

    ''' <summary>Event parameter of a quarterly property-report submission.</summary>
    Partial Public Class LIGInvEingabe
        Public Property RkvId As String
        Public Property Year As Integer
        Public Property Quartal As Integer

        Public Sub New()
        End Sub

        Public Sub New(rkvId As String, year As Integer, quartal As Integer)
            Me.RkvId = rkvId
            Me.Year = year
            Me.Quartal = quartal
        End Sub
    End Class

End Namespace

Namespace TORTERIO.BLL.PM.Parameters
    Partial Public Class Termin
        ''' <summary>The environmental-management item the appointment belongs to.</summary>
        Public Property ZuID As Integer
    End Class
End Namespace
