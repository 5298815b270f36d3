' Stand-in for the work-order members of the host platform's TORTERIO.BLL.FMAuftragsverwaltung that
' maintenance and report jobs call, on the tables of FMAuftragsverwaltung.WorkOrders.vb: orders
' (ATV_Auftrag), their assignments (ATV_Auftrag_Zuw: AuftragID, Key, Value) and categories
' (ATV_Kategorie: ID, Kategorie), with the maintenance types of TORTERIO_DOX.OT_MT_TYPES (ID,
' TypeName). The report engine is stood in for by writing a text report (named and filled from the
' arguments and the order) into the reports folder and appending it to the order's documents (ixDoc).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        ''' <summary>The order rows with this ID.</summary>
        Public Shared Function GetAuftraege(ds As TORTERIODataSource, id As Object) As DataTable
            Dim v As DataRowView = GetAuftragFromID(ds, ToInt(id))
            If v Is Nothing Then Return New DataTable("ATV_Auftrag")
            Dim t As DataTable = v.Row.Table.Clone()
            t.ImportRow(v.Row)
            Return t
        End Function

        ''' <summary>The ID of the order whose Auftragsnummer is this number, or 0.</summary>
        Public Shared Function GetAuftragIDFromAuftragsnummer(ds As TORTERIODataSource, nummer As String) As Integer
            Dim t As DataTable = ds.RunQuery("SELECT ID, Auftragsnummer FROM ATV_Auftrag WHERE Auftragsnummer=@nr", ds.GetNewParameter("@nr", nummer))
            Dim r As DataRow = If(t.Columns.Contains("Auftragsnummer"), t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("Auftragsnummer"), nummer)), Nothing)
            Return If(r Is Nothing, 0, ToInt(r("ID")))
        End Function

        ''' <summary>The assignments (Key, Value) of the order.</summary>
        Public Shared Function GetAssigns(ds As TORTERIODataSource, auftragId As Integer) As DataTable
            Dim result As New DataTable("ATV_Auftrag_Zuw")
            result.Columns.Add("Key", GetType(String))
            result.Columns.Add("Value", GetType(String))
            For Each r In Assignments(ds, "SELECT AuftragID, [Key], [Value] FROM ATV_Auftrag_Zuw WHERE AuftragID=@id", ds.GetNewParameter("@id", auftragId))
                If ToInt(r("AuftragID")) = auftragId Then result.Rows.Add(Convert.ToString(r("Key")), Convert.ToString(r("Value")))
            Next
            Return result
        End Function

        ''' <summary>The order the key/value is assigned to, or Nothing.</summary>
        Public Shared Function GetAssignedAuftragID(ds As TORTERIODataSource, key As String, value As String) As Integer?
            For Each r In Assignments(ds, "SELECT AuftragID, [Key], [Value] FROM ATV_Auftrag_Zuw WHERE [Key]=@key AND [Value]=@value", ds.GetNewParameter("@key", key), ds.GetNewParameter("@value", value))
                If Same(r("Key"), key) AndAlso Same(r("Value"), value) Then Return ToInt(r("AuftragID"))
            Next
            Return Nothing
        End Function

        ''' <summary>Adds an order category for every maintenance type that has none.</summary>
        Public Shared Sub CheckMTKategorien(ds As TORTERIODataSource)
            Dim known = GetKategorien(ds).Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r("Kategorie")).ToLower()).ToList()
            Dim types As DataTable = ds.RunQuery("SELECT ID, TypeName FROM TORTERIO_DOX.OT_MT_TYPES")
            If Not types.Columns.Contains("TypeName") Then Return
            For Each r As DataRow In types.Rows
                If Not known.Contains(r("TypeName").ToString().ToLower()) Then
                    ds.ExcecuteNonQuery("INSERT INTO ATV_Kategorie (Kategorie) VALUES (@kat)", ds.GetNewParameter("@kat", r("TypeName").ToString()))
                End If
            Next
        End Sub

        ''' <summary>The ID of the order category named like the maintenance type, or "".</summary>
        Public Shared Function GetATVKategorieFromMTTypeName(ds As TORTERIODataSource, typeName As String) As String
            Dim r As DataRow = GetKategorien(ds).Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("Kategorie"), typeName))
            Return If(r Is Nothing, "", Convert.ToString(r("ID")))
        End Function

        ''' <summary>Writes the purchase-order report of order auftragId (its number's order
        ''' nummerAuftragId) into reportPath and appends it to the order's documents.</summary>
        Public Shared Sub CreateReportBestellscheinZalsaVexAndAppendAsDocument(ds As TORTERIODataSource, reportPath As String, nummerAuftragId As Integer, auftragId As Integer, userId As Integer)
            Dim nr As String = Convert.ToString(GetAuftragsNummerFromID(ds, auftragId))
            Dim path As String = WriteReport(ds, reportPath, "Bestellschein_" & nr, auftragId, "Bestellschein", "Bestellung zu Auftrag " & nummerAuftragId)
            ds.ExcecuteNonQuery("INSERT INTO ixDoc (NAME, Label, Path, Ext, KEY_TYPE, KEY_VALUE, CRUID, CRDAT) VALUES (@name, @label, @path, @ext, @keytype, @keyvalue, @cruid, @crdat)",
                                ds.GetNewParameter("@name", "Bestellschein_" & nr), ds.GetNewParameter("@label", "Bestellschein"), ds.GetNewParameter("@path", path),
                                ds.GetNewParameter("@ext", "txt"), ds.GetNewParameter("@keytype", "AuftragsNummer"), ds.GetNewParameter("@keyvalue", nr),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdat", Date.Now))
        End Sub

        ''' <summary>Writes a report file name.txt into folder: title lines, then every column of the
        ''' order; returns its path.</summary>
        Private Shared Function WriteReport(ds As TORTERIODataSource, folder As String, name As String, auftragId As Integer, ParamArray lines As String()) As String
            Dim order As DataRowView = GetAuftragFromID(ds, auftragId)
            Dim text As New List(Of String)(lines)
            If order IsNot Nothing Then
                For Each c As DataColumn In order.Row.Table.Columns
                    text.Add(c.ColumnName & ": " & Convert.ToString(order(c.ColumnName)))
                Next
            End If
            IO.Directory.CreateDirectory(folder)
            Dim path As String = IO.Path.Combine(folder, name & ".txt")
            IO.File.WriteAllLines(path, text)
            log4net.LogManager.GetLogger(GetType(FMAuftragsverwaltung)).Info("Report written: " & path)
            Return path
        End Function
    End Class

End Namespace
