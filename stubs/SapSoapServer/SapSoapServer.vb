' Stand-in for SAP's SOAP service ZPM_RKV_WS (document/literal, SOAP 1.1) on 127.0.0.1 only, for the
' pin export and pin status jobs. ZpmRkvWsPinsCreate files a notification (Qmnum, the next number)
' for each pin of the round it got (status 10, received; a pin filed before keeps its number and
' status, its texts updated) or, for a pin without order number or text, answers an error row
' (status 99) and an E message in EtReturn. ZpmRkvWsPinsStatus / ZpmRkvWsPinsStatusMulti answer
' the pin rows it holds for the round IDs asked for: those filed here, and those of a status file
' (<Pins><item><Rgid/><Pinid/><Pinstat/><Changed/>...</item></Pins>, the EtZpmRkvIf01 row shape)
' that stands for the work SAP users did on the notifications. With user:password it asks for
' HTTP Basic authentication. Each call is printed.
'   mono stubs/SapSoapServer/bin/Debug/net48/SapSoapServer.exe [port] [statusfile] [user:password]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>One SOAP call as the server got it.</summary>
Public Class SapCall
    Public Property Operation As String
    Public Property Request As XElement
    Public Property User As String
End Class

Public Class SapSoapServer
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly Sap As XNamespace = "urn:sap-com:document:sap:soap:functions:mc-style"
    Private Shared ReadOnly RowFields As String() = {"Mandt", "Rgid", "Pin", "Rgtext", "Rgltext", "Tplnr", "Pintext", "Deeplink", "Aduser",
                                                     "Created", "Changed", "Qmnum", "Manum", "Pinstat", "Errtext", "Pinid"}
    Private Shared ReadOnly s_Servers As New Dictionary(Of Integer, SapSoapServer)
    Private ReadOnly m_Listener As New HttpListener()
    Private ReadOnly m_Lock As New Object()
    Private ReadOnly m_Pins As New List(Of Dictionary(Of String, String))
    Private ReadOnly m_Calls As New List(Of SapCall)
    Public Property Credentials As String
    Public Property Mandt As String = "100"

    Public Shared Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8405)
        Dim server As SapSoapServer = Start(port)
        server.Reset(If(args.Length > 1, args(1), Nothing))
        server.Credentials = If(args.Length > 2, args(2), Nothing)
        Console.WriteLine("SapSoapServer: listening on http://127.0.0.1:{0}/ (Ctrl+C ends it)", port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>The server on that port of 127.0.0.1, started on first use.</summary>
    Public Shared Function Start(port As Integer) As SapSoapServer
        SyncLock s_Servers
            If Not s_Servers.ContainsKey(port) Then s_Servers(port) = New SapSoapServer(port)
            Return s_Servers(port)
        End SyncLock
    End Function

    Private Sub New(port As Integer)
        m_Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        m_Listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Forgets the pins filed and the calls got; then holds the rows of the status file.</summary>
    Public Sub Reset(Optional statusFile As String = Nothing)
        SyncLock m_Lock
            m_Pins.Clear() : m_Calls.Clear()
            If statusFile Is Nothing Then Return
            For Each item In XElement.Load(statusFile).Elements("item")
                m_Pins.Add(item.Elements().ToDictionary(Function(e) e.Name.LocalName, Function(e) e.Value))
            Next
        End SyncLock
    End Sub

    ''' <summary>The calls got since the last call, oldest first.</summary>
    Public Function TakeCalls() As List(Of SapCall)
        SyncLock m_Lock
            Dim result As New List(Of SapCall)(m_Calls)
            m_Calls.Clear()
            Return result
        End SyncLock
    End Function

    Private Sub Serve()
        While m_Listener.IsListening
            Dim context As HttpListenerContext = m_Listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine("SapSoapServer: " & ex.Message)
            Finally
                context.Response.Close()
            End Try
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim response As HttpListenerResponse = context.Response
        Dim user As String = BasicUser(context.Request.Headers("Authorization"))
        If Credentials IsNot Nothing AndAlso user <> Credentials Then
            Console.WriteLine("SapSoapServer: {0} {1} -> 401", context.Request.HttpMethod, context.Request.RawUrl)
            response.StatusCode = 401
            response.AddHeader("WWW-Authenticate", "Basic realm=""SAP""")
            Return
        End If
        Dim operation As String = "", reply As XElement
        Try
            Dim body As XElement
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = XElement.Parse(reader.ReadToEnd()).Element(Soap + "Body").Elements().First()
            End Using
            operation = body.Name.LocalName
            SyncLock m_Lock
                m_Calls.Add(New SapCall With {.Operation = operation, .Request = body, .User = If(user, "").Split(":"c)(0)})
                Select Case operation
                    Case "ZpmRkvWsPinsCreate" : reply = Create(body)
                    Case "ZpmRkvWsPinsStatus" : reply = Status({body.Element("IvRgid")?.Value})
                    Case "ZpmRkvWsPinsStatusMulti" : reply = Status(body.Element("ItRgid").Elements("item").Select(Function(i) i.Element("Rgid")?.Value))
                    Case Else : Throw New InvalidOperationException("Unknown operation " & operation)
                End Select
            End SyncLock
            reply.Name = Sap + (operation & "Response")
            response.StatusCode = 200
        Catch ex As Exception
            reply = New XElement(Soap + "Fault", New XElement("faultcode", "soap-env:Client"), New XElement("faultstring", ex.Message))
            response.StatusCode = 500
        End Try
        Console.WriteLine("SapSoapServer: {0} {1} -> {2}", operation, String.Join(",", reply.Descendants("Qmnum").Select(Function(e) e.Value)), response.StatusCode)
        Dim envelope As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap-env", Soap), New XElement(Soap + "Header"),
                                     New XElement(Soap + "Body", reply))
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        response.ContentType = "text/xml; charset=utf-8"
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Files a notification for each pin of the round; a pin without order number or
    ''' text gets an error row and an E message. A pin filed before keeps its notification.</summary>
    Private Function Create(body As XElement) As XElement
        Dim round As XElement = body.Element("IsRundgang")
        Dim messages As New XElement("EtReturn"), rows As New XElement("EtZpmRkvIf01")
        If String.IsNullOrEmpty(round?.Element("Rgid")?.Value) Then
            messages.Add(Message("Rundgang ohne Rgid", "", 0, "RGID"))
            Return New XElement("R", messages, rows)
        End If
        Dim now As String = DateTime.Now.ToString("yyyyMMddHHmmss")
        Dim index As Integer = 0
        For Each pin In If(body.Element("ItPins")?.Elements("item"), Enumerable.Empty(Of XElement)())
            index += 1
            Dim row As New Dictionary(Of String, String) From {{"Mandt", Mandt}, {"Created", now}, {"Changed", now}, {"Manum", ""}}
            For Each e In round.Elements().Concat(pin.Elements())
                row(e.Name.LocalName) = e.Value
            Next
            Dim missing As String = If(Text(row, "Pin") = "", "Auftragsnummer fehlt", If(Text(row, "Pintext") = "", "Kurztext fehlt", ""))
            If missing <> "" Then
                row("Pinstat") = "99" : row("Errtext") = missing : row("Qmnum") = ""
                messages.Add(Message("Pin " & Text(row, "Pinid") & ": " & missing, Text(row, "Pinid"), index, If(Text(row, "Pin") = "", "PIN", "PINTEXT")))
            Else
                Dim filed = m_Pins.LastOrDefault(Function(p) Text(p, "Pinid") = Text(row, "Pinid") AndAlso Text(p, "Qmnum") <> "")
                If filed IsNot Nothing Then
                    For Each e In round.Elements().Concat(pin.Elements())
                        filed(e.Name.LocalName) = e.Value
                    Next
                    rows.Add(PinRow(filed))
                    Continue For
                End If
                Dim last As Long = m_Pins.Select(Function(p) CLng(Val(Text(p, "Qmnum")))).DefaultIfEmpty(0).Max()
                row("Qmnum") = Math.Max(last + 1, 300000001).ToString("D12")
                row("Pinstat") = "10" : row("Errtext") = ""
            End If
            m_Pins.Add(row)
            rows.Add(PinRow(row))
        Next
        Return New XElement("R", messages, rows)
    End Function

    Private Function Status(rgids As IEnumerable(Of String)) As XElement
        Dim asked As New HashSet(Of String)(rgids.Where(Function(r) r IsNot Nothing), StringComparer.OrdinalIgnoreCase)
        Return New XElement("R", New XElement("EtZpmRkvIf01", m_Pins.Where(Function(p) asked.Contains(Text(p, "Rgid"))).Select(AddressOf PinRow)))
    End Function

    Private Shared Function PinRow(row As Dictionary(Of String, String)) As XElement
        Return New XElement("item", RowFields.Where(Function(f) row.ContainsKey(f)).Select(Function(f) New XElement(f, row(f))))
    End Function

    Private Shared Function Message(text As String, pinid As String, row As Integer, field As String) As XElement
        Return New XElement("item", New XElement("Type", "E"), New XElement("Id", "ZPM_RKV"), New XElement("Number", "001"),
                            New XElement("Message", text), New XElement("MessageV1", pinid), New XElement("Row", row), New XElement("Field", field))
    End Function

    Private Shared Function Text(row As Dictionary(Of String, String), key As String) As String
        Return If(row.ContainsKey(key), row(key), "")
    End Function

    ''' <summary>user:password of a Basic Authorization header, or Nothing.</summary>
    Private Shared Function BasicUser(header As String) As String
        If header Is Nothing OrElse Not header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
    End Function
End Class
