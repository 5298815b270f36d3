' Stand-in for the host platform's DOX.Framework.Core.Data: PrepareSql puts the DOX schema name
' (TORTERIO_DOX) where a statement says @schema. Done for real.
Namespace DOX.Framework.Core

    Partial Public Class Data
        Public Const Schema As String = "TORTERIO_DOX"

        Public Shared Function PrepareSql(sql As String) As String
            Return If(sql, "").Replace("@schema", Schema)
        End Function
    End Class

End Namespace
