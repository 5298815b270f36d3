' Stand-in for the host platform's TORTERIO.BLL.API.APIConsumer: the HTTP side of its REST layer.
' A real HttpClient (optional proxy, Basic credentials from the caller) sends each request to the
' URL the caller gives; a non-success answer throws with its status and body.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.API
    Partial Public Class APIConsumer
        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(APIConsumer))
        Private ReadOnly m_Client As HttpClient
        Public ReadOnly Property DataSource As TORTERIODataSource

        Public Sub New(ds As TORTERIODataSource, proxy As String, credentials As ICredentials)
            DataSource = ds
            Dim handler As New HttpClientHandler()
            If Not String.IsNullOrEmpty(proxy) Then
                handler.Proxy = New WebProxy(proxy, False)
                handler.UseProxy = True
            End If
            If credentials Is CredentialCache.DefaultCredentials Then handler.UseDefaultCredentials = True
            m_Client = New HttpClient(handler)
            Dim nc As NetworkCredential = TryCast(credentials, NetworkCredential)
            If nc IsNot Nothing Then
                m_Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(nc.UserName & ":" & nc.Password)))
            End If
        End Sub

        ''' <summary>The process account, or a user with the password as the caller holds it, or none.</summary>
        Public Shared Function GetCredentials(useDefaultUser As Boolean, userName As String, password As String) As ICredentials
            If useDefaultUser Then Return CredentialCache.DefaultCredentials
            If String.IsNullOrEmpty(userName) Then Return Nothing
            Return New NetworkCredential(userName, password)
        End Function

        ''' <summary>Sends one request (a JSON body if given) and returns the answer's body.</summary>
        Public Function Send(method As HttpMethod, uri As Uri, body As String) As String
            Using request As New HttpRequestMessage(method, uri)
                If body IsNot Nothing Then request.Content = New StringContent(body, Encoding.UTF8, "application/json")
                Using response As HttpResponseMessage = m_Client.SendAsync(request).Result
                    Dim answer As String = response.Content.ReadAsStringAsync().Result
                    Log.Info(String.Format("{0} {1}: {2} {3}", method, uri, CInt(response.StatusCode), response.ReasonPhrase))
                    If Not response.IsSuccessStatusCode Then
                        Throw New HttpRequestException(String.Format("{0} {1}: {2} {3} {4}", method, uri, CInt(response.StatusCode), response.ReasonPhrase, answer))
                    End If
                    Return answer
                End Using
            End Using
        End Function
    End Class
End Namespace
