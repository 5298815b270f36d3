' Stand-in for the host platform's TORTERIO.BLL.API.APIRequestHelper: cuts the rows of a table, or
' of a view whose log table lists them as not yet sent, into requests of BatchSize rows, each with
' a JSON array of the rows (column: value) as its body.
Imports Newtonsoft.Json
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.API
    Partial Public Class APIRequestHelper
        Public Shared Property BatchSize As Integer = 100

        ''' <summary>All rows of the table, POSTed in batches.</summary>
        Public Shared Function GetBatchedRequests(ds As TORTERIODataSource, uri As Uri, table As String) As List(Of APIRequest)
            Dim rows As List(Of DataRow) = ds.RunQuery("SELECT * FROM " & table).Rows.Cast(Of DataRow)().ToList()
            Dim result As New List(Of APIRequest)
            For i As Integer = 0 To rows.Count - 1 Step BatchSize
                result.Add(New APIRequest(uri, table, ds) With {.Body = ToJson(rows.Skip(i).Take(BatchSize))})
            Next
            Return result
        End Function

        ''' <summary>The view's rows whose keys the log table holds as not yet sent, in batches per
        ''' API_method (the request's HTTP method); each request marks its log rows when sent.</summary>
        Public Shared Function GetBatchedRequests(ds As TORTERIODataSource, uri As Uri, view As String, logTable As String) As List(Of APIRequest)
            Dim viewRows As List(Of DataRow) = ds.RunQuery("SELECT * FROM " & view).Rows.Cast(Of DataRow)().ToList()
            Dim log As DataTable = ds.RunQuery("SELECT API_UID, API_origin_view, API_origin_view_key, API_method FROM " & logTable & " WHERE API_origin_view = @view AND API_batch_request_UID IS NULL", ds.GetNewParameter("@view", view))
            Dim pending = log.Rows.Cast(Of DataRow)().Where(Function(r) String.Equals(r("API_origin_view").ToString(), view, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                 (Not log.Columns.Contains("API_batch_request_UID") OrElse IsDBNull(r("API_batch_request_UID"))))
            Dim result As New List(Of APIRequest)
            For Each byMethod In pending.GroupBy(Function(r) r("API_method").ToString().ToUpperInvariant())
                Dim keys As List(Of String) = byMethod.Select(Function(r) r("API_origin_view_key").ToString()).Distinct().ToList()
                For i As Integer = 0 To keys.Count - 1 Step BatchSize
                    Dim batch As List(Of String) = keys.Skip(i).Take(BatchSize).ToList()
                    Dim request As New APIRequest(uri, view, ds) With {.Method = byMethod.Key, .LogTable = logTable,
                        .Body = ToJson(viewRows.Where(Function(v) batch.Contains(v("API_origin_view_key").ToString())))}
                    request.LogKeys.AddRange(byMethod.Where(Function(r) batch.Contains(r("API_origin_view_key").ToString())).Select(Function(r) r("API_UID")))
                    result.Add(request)
                Next
            Next
            Return result
        End Function

        Private Shared Function ToJson(rows As IEnumerable(Of DataRow)) As String
            Return JsonConvert.SerializeObject(rows.Select(Function(r) r.Table.Columns.Cast(Of DataColumn)().ToDictionary(
                Function(c) c.ColumnName, Function(c) If(IsDBNull(r(c)), Nothing, r(c)))).ToList())
        End Function
    End Class
End Namespace
