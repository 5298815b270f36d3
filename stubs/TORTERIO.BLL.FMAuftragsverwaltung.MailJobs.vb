' Stand-in for the work-order members of the host platform's TORTERIO.BLL.FMAuftragsverwaltung that the
' mail jobs call: orders are rows of ATV_Auftrag (ID, Bereich, StatusNum, Kategorie, ...), an order's
' "universe" is its row of V_ATV_UNIVERSE (atv_num_id, atv_txt_..., atv_dat_...), both asked of the data
' source; SaveAuftrag writes the changed columns of an order row as a parameterised UPDATE.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        ''' <summary>The orders of area bereich that match the row filter (DataView syntax). The
        ''' other arguments select views of the order list that the callers leave off.</summary>
        Public Shared Function GetAuftraege(ds As TORTERIODataSource, pnr As String, onlyOwn As Boolean, liegId As String, objektId As String, withClosed As Boolean,
                                            bereich As Integer, withChilds As Boolean, filter As String, onlyParents As Boolean, kategorie As Integer,
                                            withDocs As Boolean, withCosts As Boolean, top As Integer) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE Bereich=@bereich", ds.GetNewParameter("@bereich", bereich))
            Dim result As DataTable = t.Clone()
            If t.Columns.Contains("Bereich") Then
                Dim rows As DataRow() = If(String.IsNullOrEmpty(filter), t.Select(), t.Select(filter))
                For Each r In rows.Where(Function(x) Val(Convert.ToString(x("Bereich"))) = bereich)
                    result.ImportRow(r)
                Next
            End If
            result.AcceptChanges()
            Return result
        End Function

        ''' <summary>All data of order id: table "Aufträge" with its row of V_ATV_UNIVERSE.</summary>
        Public Shared Function GetAtvUniverse(ds As TORTERIODataSource, id As Object, withDetails As Boolean) As DataSet
            Dim t As DataTable = ds.RunQuery("SELECT * FROM V_ATV_UNIVERSE WHERE atv_num_id=@id", ds.GetNewParameter("@id", id))
            Dim result As DataTable = t.Clone()
            result.TableName = "Aufträge"
            If t.Columns.Contains("atv_num_id") Then
                For Each r In t.Rows.Cast(Of DataRow)().Where(Function(x) Convert.ToString(x("atv_num_id")) = Convert.ToString(id))
                    result.ImportRow(r)
                Next
            End If
            Dim set1 As New DataSet()
            set1.Tables.Add(result)
            Return set1
        End Function

        ''' <summary>Writes the columns of order row that changed since it was read, with the user and
        ''' time of the change.</summary>
        Public Shared Sub SaveAuftrag(ds As TORTERIODataSource, row As DataRow, userId As Integer)
            Dim sets As New List(Of String)
            Dim ps As New List(Of DbParameter)
            For Each c As DataColumn In row.Table.Columns
                If c.ColumnName.ToUpper() = "ID" OrElse c.ColumnName.ToUpper() = "CHUID" OrElse c.ColumnName.ToUpper() = "CHDAT" Then Continue For
                If row.HasVersion(DataRowVersion.Original) AndAlso Equals(row(c, DataRowVersion.Original), row(c, DataRowVersion.Current)) Then Continue For
                sets.Add(c.ColumnName & "=@" & c.ColumnName)
                ps.Add(ds.GetNewParameter("@" & c.ColumnName, row(c)))
            Next
            sets.Add("CHUID=@CHUID") : ps.Add(ds.GetNewParameter("@CHUID", userId))
            sets.Add("CHDAT=@CHDAT") : ps.Add(ds.GetNewParameter("@CHDAT", DateTime.Now))
            ps.Add(ds.GetNewParameter("@ID", row("ID")))
            ds.ExcecuteNonQuery("UPDATE ATV_Auftrag SET " & String.Join(", ", sets) & " WHERE ID=@ID", ps.ToArray())
        End Sub
    End Class

End Namespace
