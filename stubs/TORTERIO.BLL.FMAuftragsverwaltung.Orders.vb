' Stand-in for the order-saving members of the host platform's TORTERIO.BLL.FMAuftragsverwaltung:
' work orders are rows of ATV_Auftrag (ID, Auftragsnummer, ... as the data file has them), their
' assigned elements rows of ATV_AUFTRAG_HID (AT_ID, HID, Bemerkung, Info). Numbers and IDs are
' computed from the rows the data source holds (orders saved before included); saves are
' parameterised INSERT/UPDATE statements through the data source handed in.
Imports System.Data.Common
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        ''' <summary>The next order number yyyyNNNNNN: one above the highest number of this year in
        ''' ATV_Auftrag.</summary>
        Public Shared Function NextAuftragsNr(ds As TORTERIODataSource) As String
            Dim year As String = DateTime.Now.Year.ToString(CultureInfo.InvariantCulture)
            Dim t As DataTable = ds.RunQuery("SELECT Auftragsnummer FROM ATV_Auftrag WHERE Auftragsnummer LIKE @year + '%'", ds.GetNewParameter("@year", year))
            Dim first As Long = CLng(year) * 1000000L
            Dim max As Long = first
            If t.Columns.Contains("Auftragsnummer") Then
                For Each r As DataRow In t.Rows
                    Dim n As Long
                    If Long.TryParse(Convert.ToString(r("Auftragsnummer")), n) AndAlso n \ 1000000L = CLng(year) Then max = Math.Max(max, n)
                Next
            End If
            Return (max + 1).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Saves the order row: a row with an ID above 0 is updated, any other is inserted
        ''' with a new ID (one above the highest in ATV_Auftrag), written back into the row.
        ''' Only columns that ATV_Auftrag has are written. Returns the order's ID.</summary>
        Public Shared Function SaveAuftrag(ds As TORTERIODataSource, row As DataRow, Optional userId As Integer = 0) As Integer
            Dim existing As DataTable = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ID=@id", ds.GetNewParameter("@id", If(row.Table.Columns.Contains("ID"), row("ID"), DBNull.Value)))
            Dim columns As List(Of DataColumn) = row.Table.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName <> "ID" AndAlso
                existing.Columns.Contains(c.ColumnName) AndAlso Not {"CRUID", "CRDAT", "CHUID", "CHDAT"}.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)).ToList()
            Dim params As List(Of DbParameter) = columns.Select(Function(c) ds.GetNewParameter("@" & c.ColumnName, row(c))).ToList()
            params.Add(ds.GetNewParameter("@CHUID", userId))
            params.Add(ds.GetNewParameter("@CHDAT", DateTime.Now))
            Dim id As Integer = 0
            If row.Table.Columns.Contains("ID") AndAlso Not IsDBNull(row("ID")) Then id = CInt(Val(Convert.ToString(row("ID"))))
            If id > 0 Then
                params.Add(ds.GetNewParameter("@ID", id))
                ds.ExcecuteNonQuery("UPDATE ATV_Auftrag SET " & String.Join(", ", columns.Select(Function(c) c.ColumnName & "=@" & c.ColumnName).Concat({"CHUID=@CHUID", "CHDAT=@CHDAT"})) & " WHERE ID=@ID", params.ToArray())
                Return id
            End If
            id = FMCommon.GetMaxAutoIDFromTable(ds, "ATV_Auftrag", "ID") + 1
            params.Add(ds.GetNewParameter("@ID", id))
            params.Add(ds.GetNewParameter("@CRUID", userId))
            params.Add(ds.GetNewParameter("@CRDAT", DateTime.Now))
            Dim names As List(Of String) = columns.Select(Function(c) c.ColumnName).Concat({"CHUID", "CHDAT", "ID", "CRUID", "CRDAT"}).ToList()
            ds.ExcecuteNonQuery("INSERT INTO ATV_Auftrag (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n) "@" & n)) & ")", params.ToArray())
            If row.Table.Columns.Contains("ID") Then row("ID") = id ' callers read the new ID from the saved row
            Return id
        End Function

        ''' <summary>Assigns element hid to order auftragId (a row of ATV_AUFTRAG_HID).</summary>
        Public Shared Sub AssignHID(ds As TORTERIODataSource, auftragId As Integer, hid As Object, bemerkung As String, info As String)
            ds.ExcecuteNonQuery("INSERT INTO ATV_AUFTRAG_HID (AT_ID, HID, Bemerkung, Info) VALUES (@atid, @hid, @bemerkung, @info)",
                                ds.GetNewParameter("@atid", auftragId), ds.GetNewParameter("@hid", Convert.ToString(hid)),
                                ds.GetNewParameter("@bemerkung", If(bemerkung, "")), ds.GetNewParameter("@info", If(info, "")))
        End Sub
    End Class

End Namespace
