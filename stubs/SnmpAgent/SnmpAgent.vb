' Stand-in for the plotter (a device): a small SNMP agent on UDP. It answers each SNMP v1/v2c GET
' with the request's version, community and request id; the OID of its status text gets that text
' (device id fields and a STATUS block holding the eight ink levels it is set up with as 4-digit
' hex), any other OID noSuchName (v1) or noSuchObject (v2c). Other communities get no answer.
' Started alone it takes its settings from SnmpAgent.exe.config; tests start it with Start(...).
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class SnmpAgent
    Implements IDisposable

    Private ReadOnly m_Udp As UdpClient
    Private ReadOnly m_Oid As String
    Private ReadOnly m_Community As String
    Private ReadOnly m_Status As Byte()
    Private m_Requests As Integer

    Public ReadOnly Property Address As String
    ''' <summary>GET requests answered so far.</summary>
    Public ReadOnly Property Requests As Integer
        Get
            Return m_Requests
        End Get
    End Property

    Private Sub New(address As String, port As Integer, community As String, statusOid As String, levels As Integer())
        Me.Address = address : m_Community = community : m_Oid = statusOid.Trim("."c)
        m_Status = Encoding.ASCII.GetBytes(StatusText(levels))
        m_Udp = New UdpClient(New IPEndPoint(IPAddress.Parse(address), port))
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Shared Function Start(address As String, statusOid As String, levels As Integer(), Optional port As Integer = 161, Optional community As String = "public") As SnmpAgent
        Return New SnmpAgent(address, port, community, statusOid, levels)
    End Function

    ''' <summary>Device id fields; STATUS: position 10 fill levels given, 12 cartridge states
    ''' given, 47-54 one state per cartridge (4 = empty), 95-126 the levels as 4-digit hex.</summary>
    Public Shared Function StatusText(levels As Integer()) As String
        Dim s As Char() = New String("0"c, 127).ToCharArray()
        s(10) = "1"c : s(12) = "4"c
        For i As Integer = 0 To 7
            If levels(i) = 0 Then s(47 + i) = "4"c
            levels(i).ToString("X4").CopyTo(0, s, 95 + 4 * i, 4)
        Next
        Return "MFG:Stand-in;CMD:SNMP;MDL:Plotter;CLASS:PRINTER;DES:Stand-in plotter;STATUS:" & New String(s) & ";"
    End Function

    Private Sub Serve()
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte()
            Try
                request = m_Udp.Receive(from)
            Catch ex As Exception
                Return
            End Try
            Dim answer As Byte() = Nothing
            Try
                answer = Respond(request)
            Catch ex As Exception
                Console.WriteLine("Not an SNMP message from " & from.ToString() & ": " & ex.Message)
            End Try
            If answer IsNot Nothing Then m_Udp.Send(answer, answer.Length, from)
        Loop
    End Sub

    ''' <summary>The response to a GET, or Nothing (other PDU, other community).</summary>
    Private Function Respond(request As Byte()) As Byte()
        Dim parts As List(Of Element) = Elements(Read(request, 0).Content)
        Dim version As Byte() = parts(0).Content
        Dim community As String = Encoding.ASCII.GetString(parts(1).Content)
        ' GetNext, Set and any other PDU get no answer at all here, whereas an SNMP agent answers
        ' each of them with a Response PDU; a request with another community is dropped without
        ' any reply.
        If parts(2).Tag <> &HA0 OrElse community <> m_Community Then Return Nothing
        Dim pdu As List(Of Element) = Elements(parts(2).Content)
        Dim errorStatus As Integer = 0, errorIndex As Integer = 0
        Dim bindings As New List(Of Byte())
        Dim index As Integer = 0
        For Each vb As Element In Elements(pdu(3).Content)
            index += 1
            Dim oid As Element = Elements(vb.Content)(0)
            Dim value As Byte()
            If OidText(oid.Content) = m_Oid Then
                value = Tlv(4, m_Status)
            ElseIf version(0) = 0 Then
                value = Tlv(5)
                If errorStatus = 0 Then errorStatus = 2 : errorIndex = index
            Else
                value = Tlv(&H80)
            End If
            bindings.Add(Tlv(&H30, Tlv(6, oid.Content), value))
        Next
        Threading.Interlocked.Increment(m_Requests)
        Console.WriteLine("GET " & String.Join(", ", Elements(pdu(3).Content).Select(Function(vb) OidText(Elements(vb.Content)(0).Content))) & If(errorStatus = 0, "", " -> noSuchName"))
        Return Tlv(&H30, Tlv(2, version), Tlv(4, parts(1).Content),
                   Tlv(&HA2, Tlv(2, pdu(0).Content), Tlv(2, CByte(errorStatus)), Tlv(2, CByte(errorIndex)), Tlv(&H30, bindings.ToArray())))
    End Function

    Private Structure Element
        Public Tag As Byte
        Public Content As Byte()
    End Structure

    Private Shared Function Read(data As Byte(), ByRef pos As Integer) As Element
        Dim tag As Byte = data(pos)
        Dim len As Integer = data(pos + 1)
        pos += 2
        If len > 127 Then
            Dim n As Integer = len And 127
            len = 0
            For i As Integer = 1 To n
                len = (len << 8) Or data(pos) : pos += 1
            Next
        End If
        Dim content(len - 1) As Byte
        Array.Copy(data, pos, content, 0, len)
        pos += len
        Return New Element With {.Tag = tag, .Content = content}
    End Function

    Private Shared Function Elements(data As Byte()) As List(Of Element)
        Dim list As New List(Of Element)
        Dim pos As Integer = 0
        While pos < data.Length
            list.Add(Read(data, pos))
        End While
        Return list
    End Function

    Private Shared Function OidText(content As Byte()) As String
        Dim arcs As New List(Of Long) From {content(0) \ 40, content(0) Mod 40}
        Dim v As Long = 0
        For Each b As Byte In content.Skip(1)
            v = (v << 7) Or (b And 127)
            If b < 128 Then arcs.Add(v) : v = 0
        Next
        Return String.Join(".", arcs)
    End Function

    Private Shared Function Tlv(tag As Byte, ParamArray parts As Byte()()) As Byte()
        Dim content As Byte() = parts.SelectMany(Function(p) p).ToArray()
        Dim len As Byte() = If(content.Length < 128, {CByte(content.Length)}, {CByte(&H82), CByte(content.Length >> 8), CByte(content.Length And 255)})
        Return {tag}.Concat(len).Concat(content).ToArray()
    End Function

    Private Shared Function Tlv(tag As Byte, value As Byte) As Byte()
        Return Tlv(tag, New Byte() {value})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Udp.Close()
    End Sub

    Public Shared Sub Main()
        Dim s As Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim levels As Integer() = s("InkLevels").Split(","c).Select(Function(x) Integer.Parse(x.Trim())).ToArray()
        Using agent As SnmpAgent = Start(s("Address"), s("StatusOid"), levels, Integer.Parse(s("Port")), s("Community"))
            Console.WriteLine("SNMP agent on " & s("Address") & ":" & s("Port") & ", status OID " & s("StatusOid") & ", ink levels " & s("InkLevels"))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Class
