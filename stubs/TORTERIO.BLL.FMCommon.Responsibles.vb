' Stand-in for the host platform's person and responsibility look-ups (TORTERIO.BLL.FMCommon and
' neighbours, DOX.Framework.Core.DataSec). Each reads the matching rows from the data source it is
' handed. Tables: T_FMS_PERSON (PNR, UID, NAME, EMAIL, AKTIV,
' ABT_ID), T_FM_PERSONZUWEISUNG (RKV_ID, GRUPPE, PNR), T_DIENSTSTELLE (ABT_ID, EMAIL, LEITER_PNR),
' T_PROJEKT (ID, PROJEKTNR, RKV_ID, NAME, BEARBEITER, BAUPROJEKTLEITER, ABGESCHLOSSEN and the
' *_vollstaendig flags), T_PROCESS_DOC (ID, BEARBEITER, PROJEKTLEITER, ASSIGNED, OBJ_ASSIGNED).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The rows of a table whose columns equal the values (pairs of column name and value).</summary>
        Friend Shared Function RowsWhere(ds As TORTERIODataSource, table As String, ParamArray keys As Object()) As List(Of DataRow)
            Dim where = String.Join(" AND ", Enumerable.Range(0, keys.Length \ 2).Select(Function(i) keys(2 * i) & "=@p" & i))
            Return ds.RunQuery("SELECT * FROM " & table & " WHERE " & where, Enumerable.Range(0, keys.Length \ 2).Select(Function(i) ds.GetNewParameter("@p" & i, keys(2 * i + 1))).ToArray()).
                Rows.Cast(Of DataRow)().ToList()
        End Function

        Friend Shared Function FirstValue(ds As TORTERIODataSource, table As String, keyColumn As String, key As Object, column As String) As String
            Dim row = RowsWhere(ds, table, keyColumn, key).FirstOrDefault()
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) Then Return String.Empty
            Return Convert.ToString(row(column))
        End Function

        Private Shared Function SplitList(text As String, ParamArray separators As Char()) As List(Of String)
            Return If(text, "").Split(separators).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
        End Function

        ''' <summary>PNRs assigned to the RKV ids in the groups (all groups if none given), less the excluded ones.</summary>
        Public Shared Function GetPNRsFromProjectAndGroup(ds As TORTERIODataSource, rkvIds As String, groups As String, excludePNRs As String, excludeGroups As String) As String
            Dim ids = SplitList(rkvIds, ";"c)
            Dim rows = ds.RunQuery("SELECT RKV_ID, GRUPPE, PNR FROM T_FM_PERSONZUWEISUNG").Rows.Cast(Of DataRow)().Where(Function(r) ids.Contains(Convert.ToString(r("RKV_ID"))))
            Return FilterAssignments(rows, groups, excludePNRs, excludeGroups)
        End Function

        ''' <summary>PNRs of the users (UIDs, comma list) in the groups, less the excluded ones.</summary>
        Public Shared Function GetPNRsFromHIDandGroup(ds As TORTERIODataSource, uids As String, groups As String, excludePNRs As String, excludeGroups As String) As String
            Dim users = SplitList(uids, ","c)
            Dim pnrs = ds.RunQuery("SELECT PNR, UID FROM T_FMS_PERSON").Rows.Cast(Of DataRow)().Where(Function(r) users.Contains(Convert.ToString(r("UID")))).Select(Function(r) Convert.ToString(r("PNR"))).ToList()
            If String.IsNullOrEmpty(groups) AndAlso String.IsNullOrEmpty(excludeGroups) Then
                Return String.Join(";", pnrs.Except(SplitList(excludePNRs, ";"c)).Distinct())
            End If
            Dim rows = ds.RunQuery("SELECT RKV_ID, GRUPPE, PNR FROM T_FM_PERSONZUWEISUNG").Rows.Cast(Of DataRow)().Where(Function(r) pnrs.Contains(Convert.ToString(r("PNR"))))
            Return FilterAssignments(rows, groups, excludePNRs, excludeGroups)
        End Function

        Private Shared Function FilterAssignments(rows As IEnumerable(Of DataRow), groups As String, excludePNRs As String, excludeGroups As String) As String
            Dim wanted = SplitList(groups, ";"c)
            Dim skipGroups = SplitList(excludeGroups, ";"c)
            Dim skipPNRs = SplitList(excludePNRs, ";"c)
            Dim byPerson = rows.GroupBy(Function(r) Convert.ToString(r("PNR")))
            Return String.Join(";", byPerson.Where(Function(g) (wanted.Count = 0 OrElse g.Any(Function(r) wanted.Contains(Convert.ToString(r("GRUPPE"))))) AndAlso
                                                         Not g.Any(Function(r) skipGroups.Contains(Convert.ToString(r("GRUPPE")))) AndAlso
                                                         Not skipPNRs.Contains(g.Key)).Select(Function(g) g.Key))
        End Function

        ''' <summary>The PNR list without persons marked inactive (AKTIV 0 or false).</summary>
        Public Shared Function GetPNRsExludeInactive(ds As TORTERIODataSource, pnrs As String) As String
            Dim inactive = ds.RunQuery("SELECT PNR, AKTIV FROM T_FMS_PERSON").Rows.Cast(Of DataRow)().Where(Function(r) "0;false".Split(";"c).Contains(Convert.ToString(r("AKTIV")).Trim().ToLower())).Select(Function(r) Convert.ToString(r("PNR"))).ToList()
            Return String.Join(";", SplitList(pnrs, ";"c).Where(Function(p) Not inactive.Contains(p)))
        End Function

        ''' <summary>The internal object managers (group ObjMgmtIntern) of the RKV ids.</summary>
        Public Shared Function GetObjManInt(ds As TORTERIODataSource, rkvIds As String) As String
            Return GetPNRsFromProjectAndGroup(ds, rkvIds, "ObjMgmtIntern", "", "")
        End Function


        ''' <summary>The e-mail addresses of the departments (";" list of ids), as a ";" list.</summary>
        Public Shared Function GetDienststelleEmailFromAbtId(ds As TORTERIODataSource, abtIds As String) As String
            Return String.Join(";", SplitList(abtIds, ";"c).Select(Function(id) FirstValue(ds, "T_DIENSTSTELLE", "ABT_ID", id, "EMAIL")).Where(Function(m) m <> ""))
        End Function

        Public Shared Function GetProcessDocBearb(ds As TORTERIODataSource, docId As String) As String
            Return FirstValue(ds, "T_PROCESS_DOC", "ID", docId, "BEARBEITER")
        End Function

        Public Shared Function GetProcessDocProjektleiter(ds As TORTERIODataSource, docId As String) As String
            Return FirstValue(ds, "T_PROCESS_DOC", "ID", docId, "PROJEKTLEITER")
        End Function

        Public Shared Function GetProcessDocAssigned(ds As TORTERIODataSource, docId As String) As String
            Return FirstValue(ds, "T_PROCESS_DOC", "ID", docId, "ASSIGNED")
        End Function

        Public Shared Function GetProcessDocObjAssigned(ds As TORTERIODataSource, docId As String) As String
            Return FirstValue(ds, "T_PROCESS_DOC", "ID", docId, "OBJ_ASSIGNED")
        End Function

        Public Shared Function GetRKVIdFromProject(ds As TORTERIODataSource, projektNr As String) As String
            Return FirstValue(ds, "T_PROJEKT", "PROJEKTNR", projektNr, "RKV_ID")
        End Function

        ''' <summary>The CAFM contact (group CAFM) of the property.</summary>
        Public Shared Function GetCAFMBetreuerByRKV_ID(ds As TORTERIODataSource, rkvId As String) As String
            Return GetPNRsFromProjectAndGroup(ds, rkvId, "CAFM", "", "")
        End Function

        Public Shared Function GetBauprojektsleiterPNR(ds As TORTERIODataSource, projektNr As String) As String
            Return FirstValue(ds, "T_PROJEKT", "PROJEKTNR", projektNr, "BAUPROJEKTLEITER")
        End Function

        ''' <summary>The head of the department of the given person.</summary>
        Public Shared Function GetRefLeiterPNR(ds As TORTERIODataSource, pnr As String) As String
            Return FirstValue(ds, "T_DIENSTSTELLE", "ABT_ID", FirstValue(ds, "T_FMS_PERSON", "PNR", pnr, "ABT_ID"), "LEITER_PNR")
        End Function

        Public Shared Function GetProjektName(ds As TORTERIODataSource, projektNr As String) As String
            Return FirstValue(ds, "T_PROJEKT", "PROJEKTNR", projektNr, "NAME")
        End Function

        ''' <summary>Whether the project's completeness flag (a column of T_PROJEKT) is set.</summary>
        Public Shared Function ProjClosed(ds As TORTERIODataSource, projektNr As String, flagColumn As String) As Boolean
            Return IsTrue(FirstValue(ds, "T_PROJEKT", "PROJEKTNR", projektNr, flagColumn))
        End Function

        Public Shared Function ProjBestandsplandatenClosed(ds As TORTERIODataSource, projektNr As String) As Boolean
            Return ProjClosed(ds, projektNr, "Bestandsplandaten_vollstaendig")
        End Function
    End Class

    Partial Public Class FMObjektLayer
        ''' <summary>The responsible persons (PNR) of the object in the category.</summary>
        Public Shared Function GetObjektVerantwortlicheByKategorie(ds As TORTERIODataSource, kategorie As String, rkvId As String) As DataTable
            Return ds.RunQuery("SELECT RKV_ID, GRUPPE, PNR FROM T_FM_PERSONZUWEISUNG WHERE RKV_ID=@rkvid AND GRUPPE=@kat", ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@kat", kategorie))
        End Function
    End Class

    Partial Public Class FMProjektLayer
        ''' <summary>The handler of the project, if it is still open.</summary>
        Public Shared Function SelectOpenProjectBearbeiter(ds As TORTERIODataSource, id As Integer) As String
            Dim row = ds.GetFirstRow("SELECT ID, BEARBEITER FROM T_PROJEKT WHERE ID=@id AND ISNULL(ABGESCHLOSSEN, 0)=0", ds.GetNewParameter("@id", id))
            Return If(row Is Nothing, String.Empty, Convert.ToString(row("BEARBEITER")))
        End Function
    End Class

    Partial Public Class FMEnergieExterne
        ''' <summary>The energy-accounting record (T_EM_EBB: ID, BEZEICHNUNG, pnr1, pnr2).</summary>
        Public Shared Function SelectEBB(ds As TORTERIODataSource, ebbId As Integer) As DataRow
            Return FMCommon.RowsWhere(ds, "T_EM_EBB", "ID", ebbId).FirstOrDefault()
        End Function
    End Class

End Namespace

Namespace DOX.Framework.Core
    Partial Public Class DataSec
        ''' <summary>The users with data rights on the element (DOX_DATASEC: HID, UID, INFOPOINT); infoPoints counts the rights found.</summary>
        Public Shared Function SelectUsers(ds As TORTERIODataSource, hid As String, ByRef infoPoints As Integer) As List(Of String)
            Dim rows = TORTERIO.BLL.FMCommon.RowsWhere(ds, "DOX_DATASEC", "HID", hid)
            infoPoints = rows.Count
            Return rows.Select(Function(r) Convert.ToString(r("UID"))).Distinct().ToList()
        End Function
    End Class
End Namespace
