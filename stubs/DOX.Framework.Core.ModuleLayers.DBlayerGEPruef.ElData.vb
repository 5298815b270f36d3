' Stand-in for the device-inspection data layer of the host platform's framework
' (DOX.Framework.Core.ModuleLayers.DBlayerGEPruef): the inspection data of an electrical device are
' rows of TORTERIO_DOX.GE_PRUEF_ELDATA (PIDX_UID, EL_HERSTELLER, EL_TYPE, EL_ENERGIEEFFIZIENZKLASSE,
' EL_FABNR) read from, and written as parameterised SQL through, the data source handed in.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core.ModuleLayers

    Partial Public Class DBlayerGEPruef

        Private Shared ReadOnly ElDataColumns As String() = {"PIDX_UID", "EL_HERSTELLER", "EL_TYPE", "EL_ENERGIEEFFIZIENZKLASSE", "EL_FABNR"}

        ''' <summary>The inspection data rows of device uid (with every column, also when there are none).</summary>
        Public Shared Function SelectGeElData(ds As TORTERIODataSource, uid As Object) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT * FROM TORTERIO_DOX.GE_PRUEF_ELDATA WHERE PIDX_UID=@uid", ds.GetNewParameter("@uid", uid))
            t.AcceptChanges() ' the rows as loaded, so that InsertUpdateGePruefElData updates them
            For Each c As String In ElDataColumns.Where(Function(name) Not t.Columns.Contains(name))
                t.Columns.Add(c)
            Next
            Return t
        End Function

        ''' <summary>Inserts (new row) or updates (loaded row) the inspection data of device uid.</summary>
        Public Shared Sub InsertUpdateGePruefElData(ds As TORTERIODataSource, row As DataRow, uid As Object, withPruefung As Boolean, withHistory As Boolean)
            Dim cols As List(Of String) = ElDataColumns.Where(Function(c) c <> "PIDX_UID" AndAlso row.Table.Columns.Contains(c)).ToList()
            Dim params As List(Of DbParameter) = cols.Select(Function(c) ds.GetNewParameter("@" & c, row(c))).ToList()
            params.Add(ds.GetNewParameter("@PIDX_UID", uid))
            If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Added Then
                ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.GE_PRUEF_ELDATA (PIDX_UID, " & String.Join(", ", cols) & ") VALUES (@PIDX_UID, " & String.Join(", ", cols.Select(Function(c) "@" & c)) & ")", params.ToArray())
            Else
                ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.GE_PRUEF_ELDATA SET " & String.Join(", ", cols.Select(Function(c) c & "=@" & c)) & " WHERE PIDX_UID=@PIDX_UID", params.ToArray())
            End If
        End Sub
    End Class

End Namespace
