' Stand-in for the host platform's TORTERIO.BLL.API.APIHelperFunctions: whether the view-export log
' table DI.API_out_views_log already holds a row of the view with the given key.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.API
    Partial Public Class APIHelperFunctions
        Public Shared Function IsViewItemAlreadyProcessed(ds As TORTERIODataSource, view As String, key As String) As Boolean
            Dim log As DataTable = ds.RunQuery("SELECT API_origin_view, API_origin_view_key FROM DI.API_out_views_log WHERE API_origin_view = @view AND API_origin_view_key = @key",
                                               ds.GetNewParameter("@view", view), ds.GetNewParameter("@key", key))
            If Not log.Columns.Contains("API_origin_view_key") Then Return False
            Return log.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(r("API_origin_view").ToString(), view, StringComparison.OrdinalIgnoreCase) AndAlso r("API_origin_view_key").ToString() = key)
        End Function
    End Class
End Namespace
