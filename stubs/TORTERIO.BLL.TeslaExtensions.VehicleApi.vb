' Stand-in for the host platform's TORTERIO.BLL.TeslaExtensions: the vehicle owner API. The base
' URL is the dbo.WebConfig value "TeslaApiUrl"; the car's refresh token (T_Tesla_List) is traded
' for an access token at <base>/oauth2/v3/token, which then goes as a Bearer token with each call.
' Answers, error answers included, are returned as they come.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class TeslaExtensions
        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(TeslaExtensions))
        Private Shared ReadOnly s_Client As New HttpClient()

        Public Shared Function WakeUpCar(ds As TORTERIODataSource, carId As String) As String
            Return CallApi(ds, HttpMethod.Post, "/api/1/vehicles/{vehicle_tag}/wake_up", carId)
        End Function

        Public Shared Function GetVehicleDataInternal(ds As TORTERIODataSource, path As String, carId As String) As String
            Return CallApi(ds, HttpMethod.Get, path, carId)
        End Function

        Private Shared Function CallApi(ds As TORTERIODataSource, method As HttpMethod, path As String, carId As String) As String
            Dim baseUrl As String = WebConfigValue(ds, "TeslaApiUrl").TrimEnd("/"c)
            Dim car As DataRow = ds.RunQuery("SELECT CarID, RefreshToken FROM T_Tesla_List WHERE CarID = @car", ds.GetNewParameter("@car", carId)).
                Rows.Cast(Of DataRow)().First(Function(r) r("CarID").ToString() = carId)
            Dim tokenBody As String = New JObject(New JProperty("grant_type", "refresh_token"), New JProperty("client_id", "ownerapi"), New JProperty("refresh_token", car("RefreshToken").ToString())).ToString()
            Dim tokenAnswer As String = s_Client.PostAsync(baseUrl & "/oauth2/v3/token", New StringContent(tokenBody, Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result
            Using request As New HttpRequestMessage(method, baseUrl & path.Replace("{vehicle_tag}", Uri.EscapeDataString(carId)))
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", CStr(JObject.Parse(tokenAnswer)("access_token")))
                Dim answer As String = s_Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
                Log.Info(String.Format("{0} {1}: {2}", method, request.RequestUri, answer))
                Return answer
            End Using
        End Function

        Private Shared Function WebConfigValue(ds As TORTERIODataSource, name As String) As String
            Dim row As DataRow = ds.RunQuery("SELECT [name], [value] FROM dbo.WebConfig WHERE [name] = @name", ds.GetNewParameter("@name", name)).
                Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) r("name").ToString() = name)
            If row Is Nothing Then Throw New InvalidOperationException("dbo.WebConfig has no value " & name)
            Return row("value").ToString()
        End Function
    End Class
End Namespace
