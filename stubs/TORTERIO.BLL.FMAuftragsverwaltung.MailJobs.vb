' Stand-in for FMAuftragsverwaltung.GetAtvUniverse of the host platform (TORTERIO.BLL): all data of a
' work order, its row of V_ATV_UNIVERSE (atv_num_id, atv_txt_..., atv_dat_...) asked of the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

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
    End Class

End Namespace
