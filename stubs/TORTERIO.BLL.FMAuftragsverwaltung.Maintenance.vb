' Stand-in for the work-order members of the host platform's TORTERIO.BLL.FMAuftragsverwaltung that
' maintenance and report jobs call: orders are rows of atv_auftrag (ID, Auftragsnummer, NummerIntern,
' Kurztitel, Langtitel, StatusNum, Beginndatum, Erledigungsdatum, TechBemerkung, CRUID, ...), their
' assignments rows of atv_assign (AuftragID, KEY, VALUE), categories rows of atv_kategorie (ID,
' Kategorie), all of the data source handed in.
' The report engine is stood in for by writing a text report
' file (named and filled from the arguments and the order) and appending it to the order's documents
' (a row of ixdoc).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        Private Shared Function Orders(ds As TORTERIODataSource, id As Object) As DataTable
            Return MaintenanceRows.TableWhere(ds.RunQuery("SELECT * FROM atv_auftrag WHERE ID=@id", ds.GetNewParameter("@id", id)), "ID", id)
        End Function

        Private Shared Function Assigns(ds As TORTERIODataSource, where As String, ParamArray pairs As Object()) As DataTable
            Dim params = Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) ds.GetNewParameter("@p" & i, pairs(2 * i + 1))).ToArray()
            Return MaintenanceRows.TableWhere(ds.RunQuery("SELECT AuftragID, [KEY], VALUE FROM atv_assign WHERE " & where, params), pairs)
        End Function

        ''' <summary>The order rows with this ID.</summary>
        Public Shared Function GetAuftraege(ds As TORTERIODataSource, id As Object) As DataTable
            Return Orders(ds, id)
        End Function

        ''' <summary>The ID of the order whose Auftragsnummer is this number, or 0.</summary>
        Public Shared Function GetAuftragIDFromAuftragsnummer(ds As TORTERIODataSource, nummer As String) As Integer
            Dim r As DataRow = MaintenanceRows.RowWhere(ds.RunQuery("SELECT ID, Auftragsnummer FROM atv_auftrag WHERE Auftragsnummer=@nr", ds.GetNewParameter("@nr", nummer)), "Auftragsnummer", nummer)
            Return If(r Is Nothing, 0, CInt(r("ID")))
        End Function

        ''' <summary>The assignments (KEY, VALUE) of the order.</summary>
        Public Shared Function GetAssigns(ds As TORTERIODataSource, auftragId As Integer) As DataTable
            Return Assigns(ds, "AuftragID=@p0", "AuftragID", auftragId)
        End Function

        ''' <summary>The orders (AuftragID) a maintenance instance is assigned to (KEY "MTID").</summary>
        Public Shared Function GetAssignedAuftrag(ds As TORTERIODataSource, maintainId As Integer) As DataTable
            Return Assigns(ds, "[KEY]=@p0 AND VALUE=@p1", "KEY", "MTID", "VALUE", maintainId)
        End Function

        ''' <summary>The order the key/value is assigned to, or Nothing.</summary>
        Public Shared Function GetAssignedAuftragID(ds As TORTERIODataSource, key As String, value As String) As Integer?
            Dim t As DataTable = Assigns(ds, "[KEY]=@p0 AND VALUE=@p1", "KEY", key, "VALUE", value)
            Return If(t.Rows.Count = 0, CType(Nothing, Integer?), CInt(t.Rows(0)("AuftragID")))
        End Function

        ''' <summary>Adds an order category for every maintenance type (OT_MT_TYPES) that has none.</summary>
        Public Shared Sub CheckMTKategorien(ds As TORTERIODataSource)
            Dim known = ds.RunQuery("SELECT ID, Kategorie FROM atv_kategorie").Rows.Cast(Of DataRow)().Select(Function(r) r("Kategorie").ToString().ToLower()).ToList()
            Dim types As DataTable = ds.RunQuery("SELECT ID, TypeName FROM TORTERIO_DOX.OT_MT_TYPES")
            If Not types.Columns.Contains("TypeName") Then Return
            For Each r As DataRow In types.Rows
                If Not known.Contains(r("TypeName").ToString().ToLower()) Then
                    ds.ExcecuteNonQuery("INSERT INTO atv_kategorie (Kategorie) VALUES (@kat)", ds.GetNewParameter("@kat", r("TypeName").ToString()))
                End If
            Next
        End Sub

        ''' <summary>The ID of the order category named like the maintenance type, or "".</summary>
        Public Shared Function GetATVKategorieFromMTTypeName(ds As TORTERIODataSource, typeName As String) As String
            Dim r As DataRow = MaintenanceRows.RowWhere(ds.RunQuery("SELECT ID, Kategorie FROM atv_kategorie WHERE Kategorie=@kat", ds.GetNewParameter("@kat", typeName)), "Kategorie", typeName)
            Return If(r Is Nothing, "", r("ID").ToString())
        End Function

        ''' <summary>Writes the purchase-order report of order auftragId (number lookup id
        ''' nummerAuftragId) into reportPath and appends it to the order's documents.</summary>
        Public Shared Sub CreateReportBestellscheinZalsaVexAndAppendAsDocument(ds As TORTERIODataSource, reportPath As String, nummerAuftragId As Integer, auftragId As Integer, userId As Integer)
            WriteReportAndAppend(ds, reportPath, "Bestellschein", auftragId, userId, "Bestellschein", "Auftrag (Nummer): " & nummerAuftragId)
        End Sub

        ''' <summary>Writes the safety-instruction report of the order into savePath and appends it to
        ''' the order's documents.</summary>
        Public Shared Sub CreateReportUnterweisungAndAppendAsDocument(ds As TORTERIODataSource, savePath As String, auftragId As Integer)
            WriteReportAndAppend(ds, savePath, "Unterweisung", auftragId, 0, "Unterweisung")
        End Sub

        Private Shared Sub WriteReportAndAppend(ds As TORTERIODataSource, folder As String, kind As String, auftragId As Integer, userId As Integer, ParamArray lines As String())
            Dim order As DataRowView = GetAuftragFromID(ds, auftragId)
            Dim text As New Text.StringBuilder()
            For Each l In lines
                text.AppendLine(l)
            Next
            text.AppendLine("Auftrag: " & auftragId)
            If order IsNot Nothing Then
                For Each c As DataColumn In order.Row.Table.Columns
                    text.AppendLine(c.ColumnName & ": " & order(c.ColumnName).ToString())
                Next
            End If
            IO.Directory.CreateDirectory(folder)
            Dim fileName As String = String.Format("{0}_{1}_{2:yyyyMMddHHmmss}.txt", kind, auftragId, DateTime.Now)
            Dim path As String = IO.Path.Combine(folder, fileName)
            IO.File.WriteAllText(path, text.ToString())
            log4net.LogManager.GetLogger(GetType(FMAuftragsverwaltung)).Info("Report written: " & path)
            ds.ExcecuteNonQuery("INSERT INTO ixdoc (RKV, HID, Categories, Label, RootFolder, DestFile, CRUID, CRDATE) VALUES ('RKV', @key, 'Auftragsverwaltung', @label, @folder, @file, @cruid, @crdate)",
                                ds.GetNewParameter("@key", auftragId.ToString()), ds.GetNewParameter("@label", kind), ds.GetNewParameter("@folder", folder),
                                ds.GetNewParameter("@file", path), ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub
    End Class

End Namespace
