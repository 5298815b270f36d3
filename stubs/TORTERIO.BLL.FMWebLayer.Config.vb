' Stand-in for the host platform's TORTERIO.BLL.FMWebLayer: web settings are rows of dbo.WebConfig
' (Name, Value) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMWebLayer

        ''' <summary>The Value of setting name, or defaultValue when there is none.</summary>
        Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, name As String, defaultValue As Object) As String
            Dim t As DataTable = ds.RunQuery("SELECT [Name], [Value] FROM dbo.WebConfig WHERE [Name]=@name", ds.GetNewParameter("@name", If(name, "")))
            If t.Columns.Contains("Name") AndAlso t.Columns.Contains("Value") Then
                Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) String.Equals(Convert.ToString(x("Name")), name, StringComparison.OrdinalIgnoreCase))
                If r IsNot Nothing Then Return Convert.ToString(r("Value"))
            End If
            Return If(defaultValue Is Nothing, Nothing, Convert.ToString(defaultValue))
        End Function
    End Class

End Namespace
