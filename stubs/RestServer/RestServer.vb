' Stand-in for the outside HTTP services of the REST and HTTP jobs, on 127.0.0.1 only: a JSON REST
' endpoint (rows POSTed/PUT to a path are kept and GET gives them back), the vehicle owner API
' (token, wake_up, vehicle_data), the helpdesk's REST API (uploads, issues, helpdesk tickets), the
' contractor feedback service (acceptance, answer XML) and SAP's SOAP endpoints. Every answer is
' computed from the request. It is also an HTTP proxy: a CONNECT is answered with TLS under the
' stand-in certificate of tickets.example (signed by the test CA in trust/), so a job whose code
' names a fixed https host reaches this server through the proxy setting. Each request is printed.
'   mono stubs/RestServer/bin/Debug/net48/RestServer.exe [port]      (default 8404)
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>One request as the server got it, with the status it answered.</summary>
Public Class RecordedRequest
    Public Property Method As String
    Public Property Host As String
    Public Property Path As String
    Public Property Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Body As Byte() = New Byte() {}
    Public Property Status As Integer
    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Body)
        End Get
    End Property
End Class

Public Class RestServer
    Private Shared ReadOnly s_Servers As New Dictionary(Of Integer, RestServer)
    Private ReadOnly m_Listener As TcpListener
    Private ReadOnly m_Lock As New Object()
    Private ReadOnly m_Store As New Dictionary(Of String, JArray)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Tokens As New HashSet(Of String)
    Private ReadOnly m_Awake As New HashSet(Of String)
    Private m_Counter As Integer
    Private m_Certificate As X509Certificate2
    Public ReadOnly Property Requests As New List(Of RecordedRequest)
    Public ReadOnly Property Port As Integer
    ''' <summary>Print each request (the program does; a test reads Requests instead).</summary>
    Public Shared Property Echo As Boolean

    Public Shared Sub Main(args As String())
        Echo = True
        Start(If(args.Length > 0, CInt(args(0)), 8404))
        Console.WriteLine("RestServer: listening on 127.0.0.1:" & If(args.Length > 0, args(0), "8404") & " (Ctrl+C ends it)")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>The server on that port of 127.0.0.1, started on first use (port 0: a free port, see Port).</summary>
    Public Shared Function Start(port As Integer) As RestServer
        SyncLock s_Servers
            If Not s_Servers.ContainsKey(port) Then s_Servers(port) = New RestServer(port)
            Return s_Servers(port)
        End SyncLock
    End Function

    Private Sub New(port As Integer)
        m_Listener = New TcpListener(IPAddress.Loopback, port)
        m_Listener.Start()
        Me.Port = CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>The requests got since the last call, oldest first.</summary>
    Public Function TakeRequests() As List(Of RecordedRequest)
        SyncLock m_Lock
            Dim result As New List(Of RecordedRequest)(Requests)
            Requests.Clear()
            Return result
        End SyncLock
    End Function

    Private Sub AcceptLoop()
        While True
            Dim client As TcpClient = m_Listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim request As RecordedRequest = ReadRequest(stream)
                If request Is Nothing Then Return
                If request.Method = "CONNECT" Then
                    Dim host As String = request.Path.Split(":"c)(0)
                    Write(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(Certificate(), False, System.Security.Authentication.SslProtocols.Tls12, False)
                    stream = tls
                    request = ReadRequest(stream)
                    If request Is Nothing Then Return
                    request.Host = host
                End If
                Dim status As Integer = 200, contentType As String = "application/json", body As String = ""
                Try
                    Answer(request, status, contentType, body)
                Catch ex As Exception
                    status = 500 : contentType = "text/plain" : body = ex.Message
                End Try
                request.Status = status
                SyncLock m_Lock
                    Requests.Add(request)
                End SyncLock
                Dim shown As String = If(request.Body.Length = 0, "", vbCrLf & "  " & If(request.Headers.ContainsKey("Content-Type") AndAlso request.Headers("Content-Type").Contains("octet"), "<" & request.Body.Length & " bytes>", Left(request.Text, 2000)))
                Dim auth As String = If(request.Headers.ContainsKey("Authorization"), request.Headers("Authorization"), "")
                If auth.StartsWith("Basic ") Then auth = " [user " & Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(":"c)(0) & "]" Else auth = ""
                If Echo Then Console.WriteLine("RestServer: {0} {1}{2}{3}{4} -> {5}{6}", request.Method, request.Host, request.Path, If(request.Query.Count > 0, "?" & String.Join("&", request.Query.Select(Function(q) q.Key & "=" & q.Value)), ""), auth, status, shown)
                Dim data As Byte() = Encoding.UTF8.GetBytes(body)
                Write(stream, String.Format("HTTP/1.1 {0} {1}{2}Content-Type: {3}; charset=utf-8{2}Content-Length: {4}{2}Connection: close{2}{5}{2}", status, Reason(status), vbCrLf, contentType, data.Length,
                                            If(status = 401, "WWW-Authenticate: Basic realm=""stand-in""" & vbCrLf, "")))
                stream.Write(data, 0, data.Length)
                stream.Flush()
            End Using
        Catch ex As Exception
            If Echo Then Console.WriteLine("RestServer: " & ex.Message)
        End Try
    End Sub

    ' ---- the services ----
    Private Sub Answer(r As RecordedRequest, ByRef status As Integer, ByRef contentType As String, ByRef body As String)
        Dim path As String = r.Path.TrimEnd("/"c)
        Dim parts As String() = path.Split("/"c)
        ' Any non-empty refresh_token is accepted in this stub and turned into an access token,
        ' unlike a real OAuth token endpoint, which rejects a refresh token it did not issue.
        If r.Method = "POST" AndAlso path.EndsWith("/oauth2/v3/token", StringComparison.OrdinalIgnoreCase) Then
            Dim refresh As String = CStr(JObject.Parse(r.Text)("refresh_token"))
            If String.IsNullOrEmpty(refresh) Then status = 400 : body = "{""error"":""invalid_request""}" : Return
            Dim token As String = "at-" & Hash(Encoding.UTF8.GetBytes(refresh))
            SyncLock m_Lock
                m_Tokens.Add(token)
            End SyncLock
            body = New JObject(New JProperty("access_token", token), New JProperty("token_type", "Bearer"), New JProperty("expires_in", 28800)).ToString(Newtonsoft.Json.Formatting.None)
        ElseIf path.StartsWith("/api/1/vehicles/", StringComparison.OrdinalIgnoreCase) AndAlso parts.Length = 6 Then
            Dim car As String = Uri.UnescapeDataString(parts(4))
            Dim bearer As String = If(r.Headers.ContainsKey("Authorization"), r.Headers("Authorization").Replace("Bearer ", ""), "")
            SyncLock m_Lock
                If Not m_Tokens.Contains(bearer) Then status = 401 : body = "{""error"":""invalid bearer token""}" : Return
                If parts(5) = "wake_up" AndAlso r.Method = "POST" Then
                    m_Awake.Add(car)
                    body = New JObject(New JProperty("response", New JObject(New JProperty("id", car), New JProperty("state", "online")))).ToString(Newtonsoft.Json.Formatting.None)
                ElseIf parts(5) = "vehicle_data" AndAlso r.Method = "GET" Then
                    If Not m_Awake.Contains(car) Then status = 408 : body = "{""response"":null,""error"":""vehicle unavailable: vehicle is offline or asleep""}" : Return
                    ' The odometer (miles) comes from the car's id: its digits, the last six read as tenths.
                    Dim digits As String = New String(car.Where(AddressOf Char.IsDigit).ToArray())
                    Dim miles As Decimal = CDec(If(digits = "", 0, CLng(Right(digits, 6)))) / 10D
                    body = New JObject(New JProperty("response", New JObject(New JProperty("id", car), New JProperty("vehicle_state", New JObject(New JProperty("odometer", miles)))))).ToString(Newtonsoft.Json.Formatting.None)
                Else
                    status = 404 : body = "{""error"":""not found""}"
                End If
            End SyncLock
        ElseIf path.EndsWith("/uploads.xml", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith("/issues.json", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith("/helpdesk/create_ticket.json", StringComparison.OrdinalIgnoreCase) Then
            Helpdesk(r, path, status, contentType, body)
        ElseIf path.EndsWith("/GetAuftragsRueckmeldung", StringComparison.OrdinalIgnoreCase) OrElse path.IndexOf("Accept", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Feedback(r, path, contentType, body)
        ElseIf r.Body.Length > 0 AndAlso r.Text.TrimStart().StartsWith("<") Then
            Soap(r, status, contentType, body)
        Else
            Rest(r, path, status, body)
        End If
    End Sub

    ''' <summary>JSON REST: POST/PUT keep the rows under the path, GET gives them back, DELETE removes rows of the same API_origin_view_key.</summary>
    Private Sub Rest(r As RecordedRequest, path As String, ByRef status As Integer, ByRef body As String)
        SyncLock m_Lock
            If Not m_Store.ContainsKey(path) Then m_Store(path) = New JArray()
            Dim stored As JArray = m_Store(path)
            If r.Method = "GET" Then body = stored.ToString(Newtonsoft.Json.Formatting.None) : Return
            Dim items As JArray
            Try
                Dim token As JToken = JToken.Parse(r.Text)
                items = If(token.Type = JTokenType.Array, CType(token, JArray), New JArray(token))
            Catch ex As Exception
                status = 400 : body = "{""error"":""the body is no JSON""}" : Return
            End Try
            If r.Method = "DELETE" Then
                Dim keys = items.Select(Function(i) CStr(i("API_origin_view_key"))).ToList()
                Dim gone = stored.Where(Function(s) keys.Contains(CStr(s("API_origin_view_key")))).ToList()
                gone.ForEach(Sub(s) s.Remove())
                body = New JObject(New JProperty("deleted", gone.Count)).ToString(Newtonsoft.Json.Formatting.None)
            ElseIf r.Method = "POST" OrElse r.Method = "PUT" Then
                For Each item In items
                    stored.Add(item)
                Next
                body = New JObject(New JProperty("received", items.Count), New JProperty("stored", stored.Count)).ToString(Newtonsoft.Json.Formatting.None)
            Else
                status = 405 : body = "{""error"":""method not allowed""}"
            End If
        End SyncLock
    End Sub

    ''' <summary>The helpdesk's REST API: the API key header is required; an upload gives a token,
    ''' an issue or ticket needs a project and a subject (a ticket also the contact's email).</summary>
    Private Sub Helpdesk(r As RecordedRequest, path As String, ByRef status As Integer, ByRef contentType As String, ByRef body As String)
        ' Any non-empty API key header passes in this stub, unlike the real helpdesk API, which
        ' answers 401 to a key that belongs to no user.
        If Not r.Headers.ContainsKey("X-Redmine-API-Key") OrElse r.Headers("X-Redmine-API-Key") = "" Then status = 401 : body = "" : Return
        Dim n As Integer = Interlocked.Increment(m_Counter)
        If path.EndsWith("/uploads.xml", StringComparison.OrdinalIgnoreCase) Then
            status = 201 : contentType = "application/xml"
            body = New XElement("upload", New XElement("id", n), New XElement("token", n & "." & Hash(r.Body))).ToString(SaveOptions.DisableFormatting)
            Return
        End If
        Dim request As JObject = JObject.Parse(r.Text)
        Dim ticket As Boolean = path.EndsWith("create_ticket.json", StringComparison.OrdinalIgnoreCase)
        Dim issue As JObject = If(ticket, CType(request("ticket")?("issue"), JObject), CType(request("issue"), JObject))
        Dim errors As New List(Of String)
        If issue Is Nothing OrElse CInt(If(issue("project_id"), 0)) = 0 Then errors.Add("Project cannot be blank")
        If issue Is Nothing OrElse String.IsNullOrEmpty(CStr(issue("subject"))) Then errors.Add("Subject cannot be blank")
        If ticket AndAlso String.IsNullOrEmpty(CStr(request("ticket")?("contact")?("email"))) Then errors.Add("Contact email cannot be blank")
        If errors.Count > 0 Then status = 422 : body = New JObject(New JProperty("errors", New JArray(errors))).ToString(Newtonsoft.Json.Formatting.None) : Return
        status = 201
        Dim answer As New JObject(New JProperty("id", n), New JProperty("project", New JObject(New JProperty("id", issue("project_id")))),
                                  New JProperty("subject", issue("subject")), New JProperty("attachments", If(issue("uploads"), New JArray()).Count()))
        body = New JObject(New JProperty("issue", answer)).ToString(Newtonsoft.Json.Formatting.None)
    End Sub

    ''' <summary>The contractor feedback service: the acceptance and the answer for an order mail's answer id (a GUID; anything else: no answer yet).</summary>
    Private Sub Feedback(r As RecordedRequest, path As String, ByRef contentType As String, ByRef body As String)
        Dim id As Guid
        If Not r.Query.ContainsKey("atvuid") OrElse Not Guid.TryParse(r.Query("atvuid"), id) Then body = "" : Return
        contentType = "application/xml"
        If Not path.EndsWith("/GetAuftragsRueckmeldung", StringComparison.OrdinalIgnoreCase) Then
            body = New XElement("Accepted", New XAttribute("atvuid", id), DateTime.Now.ToString("yyyyMMddHHmmss")).ToString(SaveOptions.DisableFormatting)
            Return
        End If
        Dim hex As String = id.ToString("N")
        Dim invoice As String = "RE-" & hex.Substring(0, 8).ToUpperInvariant()
        Dim file As String = "Rechnung_" & invoice & ".pdf"
        body = New XElement("Rueckmeldung", New XAttribute("atvuid", id),
                   New XElement("Dokumente", New XElement("Document", New XElement("Name", file), New XElement("Label", "Rechnung " & invoice), New XElement("Ext", "pdf"),
                                                          New XElement("DestFile", file), New XElement("Data", Convert.ToBase64String(Encoding.UTF8.GetBytes("Rechnung " & invoice))))),
                   New XElement("Ticket", New XElement("beschr", "Erledigt, Rückmeldung " & id.ToString()), New XElement("durchfuehrung", DateTime.Now.ToString("yyyyMMdd")),
                                New XElement("kosten", Convert.ToInt32(hex.Substring(0, 3), 16)), New XElement("rechnungsnr", invoice))).ToString(SaveOptions.DisableFormatting)
    End Sub

    ''' <summary>SAP's SOAP endpoints: Basic authentication required; the answer names the function called and what it took over.</summary>
    Private Sub Soap(r As RecordedRequest, ByRef status As Integer, ByRef contentType As String, ByRef body As String)
        Dim env As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim rfc As XNamespace = "urn:sap-com:document:sap:rfc:functions"
        contentType = "text/xml"
        ' Any Basic user name and password pass in this stub, and every call found in the SOAP
        ' body is answered with a success item (TYPE S), unlike SAP, which checks the credentials
        ' and can answer with error messages.
        If Not r.Headers.ContainsKey("Authorization") OrElse Not r.Headers("Authorization").StartsWith("Basic ") Then status = 401 : body = "" : Return
        Dim user As String = Encoding.UTF8.GetString(Convert.FromBase64String(r.Headers("Authorization").Substring(6))).Split(":"c)(0)
        Dim call_ As XElement = XElement.Parse(r.Text).Element(env + "Body")?.Elements().FirstOrDefault()
        If call_ Is Nothing Then
            status = 500
            body = New XElement(env + "Envelope", New XElement(env + "Body", New XElement(env + "Fault", New XElement("faultcode", "soap-env:Client"), New XElement("faultstring", "no SOAP body")))).ToString(SaveOptions.DisableFormatting)
            Return
        End If
        Dim field As Func(Of String, String) = Function(n) If(call_.Element(n)?.Value, "")
        Dim message As String
        If call_.Element("PHYSINVENTORY") IsNot Nothing Then
            message = String.Format("Inventurbeleg {0}/{1}: {2} Positionen übernommen", field("PHYSINVENTORY"), field("FISCALYEAR"), call_.Elements().Count(Function(e) e.HasElements))
        ElseIf call_.Element("ASSET") IsNot Nothing Then
            message = String.Format("Anlage {0}-{1} geändert", field("ASSET"), field("SUBNUMBER"))
        Else
            message = String.Format("Inventar {0} erfasst", field("ZBARCODE"))
        End If
        body = New XElement(env + "Envelope", New XAttribute(XNamespace.Xmlns + "soap-env", env), New XElement(env + "Header"),
                   New XElement(env + "Body", New XElement(rfc + (call_.Name.LocalName & "Response"), New XAttribute(XNamespace.Xmlns + "n0", rfc),
                       New XElement("RETURN", New XElement("item", New XElement("TYPE", "S"), New XElement("MESSAGE", message), New XElement("USER", user.ToUpperInvariant())))))).ToString(SaveOptions.DisableFormatting)
    End Sub

    ' ---- HTTP ----
    Private Shared Function ReadRequest(stream As Stream) As RecordedRequest
        Dim head As String = ReadLine(stream)
        If String.IsNullOrEmpty(head) Then Return Nothing
        Dim first As String() = head.Split(" "c)
        Dim r As New RecordedRequest With {.Method = first(0).ToUpperInvariant()}
        Dim target As String = first(1)
        Dim line As String = ReadLine(stream)
        While Not String.IsNullOrEmpty(line)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then r.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            line = ReadLine(stream)
        End While
        If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then target = New Uri(target).PathAndQuery
        r.Host = If(r.Headers.ContainsKey("Host"), r.Headers("Host"), "")
        Dim q As Integer = target.IndexOf("?"c)
        r.Path = Uri.UnescapeDataString(If(q < 0, target, target.Substring(0, q)))
        If q >= 0 Then
            For Each pair As String In target.Substring(q + 1).Split("&"c).Where(Function(p) p <> "")
                Dim kv As String() = pair.Split({"="c}, 2)
                r.Query(Uri.UnescapeDataString(kv(0))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
            Next
        End If
        If r.Headers.ContainsKey("Expect") AndAlso r.Headers("Expect").Equals("100-continue", StringComparison.OrdinalIgnoreCase) Then Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        If r.Headers.ContainsKey("Content-Length") Then
            r.Body = ReadBytes(stream, CInt(r.Headers("Content-Length")))
        ElseIf r.Headers.ContainsKey("Transfer-Encoding") AndAlso r.Headers("Transfer-Encoding").Contains("chunked") Then
            Dim all As New MemoryStream()
            Dim size As Integer = Convert.ToInt32(ReadLine(stream).Split(";"c)(0).Trim(), 16)
            While size > 0
                Dim chunk As Byte() = ReadBytes(stream, size)
                all.Write(chunk, 0, chunk.Length)
                ReadLine(stream)
                size = Convert.ToInt32(ReadLine(stream).Split(";"c)(0).Trim(), 16)
            End While
            ReadLine(stream)
            r.Body = all.ToArray()
        End If
        Return r
    End Function

    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Dim b As Integer = stream.ReadByte()
        While b >= 0 AndAlso b <> 10
            If b <> 13 Then bytes.Add(CByte(b))
            b = stream.ReadByte()
        End While
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Shared Function ReadBytes(stream As Stream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(data, done, count - done)
            If n <= 0 Then Exit While
            done += n
        End While
        Return data
    End Function

    Private Shared Sub Write(stream As Stream, text As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(data, 0, data.Length)
        stream.Flush()
    End Sub

    Private Shared Function Reason(status As Integer) As String
        Select Case status
            Case 200 : Return "OK"
            Case 201 : Return "Created"
            Case 400 : Return "Bad Request"
            Case 401 : Return "Unauthorized"
            Case 404 : Return "Not Found"
            Case 405 : Return "Method Not Allowed"
            Case 408 : Return "Request Timeout"
            Case 422 : Return "Unprocessable Entity"
            Case Else : Return "Internal Server Error"
        End Select
    End Function

    Private Shared Function Hash(data As Byte()) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").Substring(0, 16).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>The stand-in certificate for tickets.example (embedded, signed by the test CA).</summary>
    Private Function Certificate() As X509Certificate2
        If m_Certificate Is Nothing Then
            Using s As Stream = GetType(RestServer).Assembly.GetManifestResourceStream("tickets.example.pfx"), ms As New MemoryStream()
                s.CopyTo(ms)
                m_Certificate = New X509Certificate2(ms.ToArray(), "stand-in", X509KeyStorageFlags.Exportable)
            End Using
        End If
        Return m_Certificate
    End Function
End Class
