' Stand-in for the host platform's TORTERIO.BLL.API.APIRequest: one REST call. GetData GETs JSON
' from its URL and inserts each object of the answer as a row of its table; SendData sends its JSON
' body with its method, logs the answer in di.API_out_batch_request_log when asked, and marks the
' log-table rows it carried as sent. All writes are parameterised SQL through the data source.
Imports System.Data.Common
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.API
    Partial Public Class APIRequest
        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(APIRequest))
        Private ReadOnly m_ds As TORTERIODataSource
        Public ReadOnly Property Uri As Uri
        Public ReadOnly Property Table As String
        Public Property Method As String = "POST"
        Public Property Body As String = "[]"
        ''' <summary>The log table whose rows (LogKeys = their API_UID) this request carries.</summary>
        Public Property LogTable As String
        Public ReadOnly Property LogKeys As New List(Of Object)

        Public Sub New(uri As Uri, table As String, ds As TORTERIODataSource)
            Me.Uri = uri
            Me.Table = table
            m_ds = ds
        End Sub

        ''' <summary>GETs the URL; each JSON object of the answer (an array or one object) becomes a row of Table.</summary>
        Public Function GetData(consumer As APIConsumer, logResult As Boolean) As Integer
            Dim answer As String = consumer.Send(HttpMethod.Get, Uri, Nothing)
            Dim token As JToken = JToken.Parse(answer)
            Dim items As List(Of JObject) = If(token.Type = JTokenType.Array, token.Children(Of JObject)().ToList(), New List(Of JObject) From {CType(token, JObject)})
            For Each item As JObject In items
                Dim insert As New InsertUpateManager(m_ds, Table)
                For Each p As JProperty In item.Properties()
                    insert.AddDataParameter(p.Name, If(TypeOf p.Value Is JValue, CType(p.Value, JValue).Value, p.Value.ToString(Formatting.None)))
                Next
                insert.PerformInsert()
            Next
            Log.Info(String.Format("{0} row(s) from {1} written to {2}", items.Count, Uri, Table))
            If logResult Then LogAnswer(Guid.NewGuid(), answer)
            Return items.Count
        End Function

        ''' <summary>Sends Body with Method to the URL and returns the answer.</summary>
        Public Function SendData(consumer As APIConsumer, logResult As Boolean) As String
            Log.Info(String.Format("{0} {1}: {2}", Method, Uri, Body))
            Dim answer As String = consumer.Send(New HttpMethod(Method), Uri, Body)
            Dim batch As Guid = Guid.NewGuid()
            If logResult Then LogAnswer(batch, answer)
            If LogTable IsNot Nothing AndAlso LogKeys.Count > 0 Then
                Dim prms As New List(Of DbParameter) From {m_ds.GetNewParameter("@batch", batch), m_ds.GetNewParameter("@sent", DateTime.Now)}
                prms.AddRange(LogKeys.Select(Function(k, i) m_ds.GetNewParameter("@k" & i, k)))
                m_ds.ExcecuteNonQuery(String.Format("UPDATE {0} SET API_batch_request_UID=@batch, API_processed=@sent WHERE API_UID IN ({1})", LogTable,
                                                    String.Join(", ", LogKeys.Select(Function(k, i) "@k" & i))), prms.ToArray())
            End If
            Return answer
        End Function

        Private Sub LogAnswer(batch As Guid, answer As String)
            Dim insert As New InsertUpateManager(m_ds, "di.API_out_batch_request_log")
            insert.AddDataParameter("API_batch_request_UID", batch)
            insert.AddDataParameter("API_request", Method & " " & Uri.ToString() & If(Method = "GET", "", " " & Body))
            insert.AddDataParameter("API_response", answer)
            insert.AddDataParameter("API_processed", DateTime.Now)
            insert.PerformInsert()
        End Sub
    End Class
End Namespace
