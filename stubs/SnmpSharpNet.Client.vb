' Stand-in for SnmpSharpNet (an SNMP client library no registry serves): the members the plotter
' job calls, as a small working SNMP v1/v2c GET client. Messages are BER-encoded (version,
' community, PDU with request id and variable bindings), sent over UDP to the target's address and
' port, retried on time-out, and the response with the same request id is decoded into a packet.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace SnmpSharpNet
    Partial Public MustInherit Class AsnType
    End Class

    Partial Public Class OctetString
        Inherits AsnType
        Public ReadOnly Property Bytes As Byte()
        Public Sub New(value As String)
            Bytes = Encoding.UTF8.GetBytes(value)
        End Sub
        Public Sub New(value As Byte())
            Bytes = value
        End Sub
        ''' <summary>The text when every byte is printable, else the bytes in hex.</summary>
        Public Overrides Function ToString() As String
            If Bytes.All(Function(b) b >= 32 OrElse b = 9 OrElse b = 10 OrElse b = 13) Then Return Encoding.UTF8.GetString(Bytes)
            Return String.Join(" ", Bytes.Select(Function(b) b.ToString("X2")))
        End Function
    End Class

    Partial Public Class IpAddress
        Inherits AsnType
        Public ReadOnly Property Address As Net.IPAddress
        Public Sub New(value As String)
            Dim ip As Net.IPAddress = Nothing
            Address = If(Net.IPAddress.TryParse(value, ip), ip, Dns.GetHostAddresses(value).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork))
        End Sub
        Public Overrides Function ToString() As String
            Return Address.ToString()
        End Function
    End Class

    Partial Public Class Integer32
        Inherits AsnType
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
    End Class

    Partial Public Class Oid
        Inherits AsnType
        Public ReadOnly Property Arcs As Long()
        Public Sub New(dotted As String)
            Arcs = dotted.Trim("."c).Split("."c).Select(Function(p) Long.Parse(p)).ToArray()
        End Sub
        Public Overrides Function ToString() As String
            Return String.Join(".", Arcs)
        End Function
    End Class

    Partial Public Class Null
        Inherits AsnType
        Public Overrides Function ToString() As String
            Return "Null"
        End Function
    End Class

    ''' <summary>Any other value: its BER tag and content (v2c exceptions, counters, ...).</summary>
    Partial Public Class AsnRaw
        Inherits AsnType
        Public ReadOnly Property Tag As Byte
        Public ReadOnly Property Content As Byte()
        Public Sub New(tag As Byte, content As Byte())
            Me.Tag = tag : Me.Content = content
        End Sub
        Public Overrides Function ToString() As String
            Select Case Tag
                Case &H80 : Return "noSuchObject"
                Case &H81 : Return "noSuchInstance"
                Case &H82 : Return "endOfMibView"
            End Select
            Return Content.Aggregate(0UL, Function(acc, b) (acc << 8) Or b).ToString()
        End Function
    End Class
End Namespace

Namespace SnmpSharpNet
    Public Enum SnmpVersion
        Ver1 = 0
        Ver2 = 1
    End Enum

    Public Enum PduType
        [Get] = &HA0
        GetNext = &HA1
        Response = &HA2
    End Enum

    Partial Public Class SnmpException
        Inherits Exception
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Partial Public Class AgentParameters
        Public Property Community As OctetString
        Public Property Version As SnmpVersion = SnmpVersion.Ver1
        Public Sub New(community As OctetString)
            Me.Community = community
        End Sub
    End Class

    Partial Public Class Vb
        Public Property Oid As Oid
        Public Property Value As AsnType
    End Class

    Partial Public Class VbCollection
        Inherits ObjectModel.Collection(Of Vb)
        ''' <summary>A binding of that OID with a Null value, as a GET sends it.</summary>
        Public Overloads Sub Add(oid As String)
            Add(New Vb With {.Oid = New Oid(oid), .Value = New Null()})
        End Sub
    End Class

    Partial Public Class Pdu
        Private Shared ReadOnly s_Random As New Random()
        Public Property Type As PduType
        Public Property RequestId As Integer = s_Random.Next(1, Integer.MaxValue)
        Public Property ErrorStatus As Integer
        Public Property ErrorIndex As Integer
        Public ReadOnly Property VbList As New VbCollection()
        Public Sub New(type As PduType)
            Me.Type = type
        End Sub
    End Class

    Partial Public Class SnmpPacket
        Public Property Version As SnmpVersion
        Public Property Community As OctetString
        Public Property Pdu As Pdu
    End Class

    Partial Public Class SnmpV1Packet
        Inherits SnmpPacket
    End Class

    Partial Public Class SnmpV2Packet
        Inherits SnmpPacket
    End Class

    Partial Public Class UdpTarget
        Private ReadOnly m_Peer As IPEndPoint
        Private ReadOnly m_Timeout As Integer
        Private ReadOnly m_Retry As Integer

        ''' <summary>Target at peer:port; timeout in milliseconds for each try, retry further tries.</summary>
        Public Sub New(peer As IpAddress, port As Integer, timeout As Integer, retry As Integer)
            m_Peer = New IPEndPoint(peer.Address, port) : m_Timeout = timeout : m_Retry = retry
        End Sub

        ''' <summary>Sends the PDU and returns the response with its request id.</summary>
        Public Function Request(pdu As Pdu, param As AgentParameters) As SnmpPacket
            Dim message As Byte() = Ber.Tlv(&H30, Ber.Int(param.Version), Ber.Tlv(4, param.Community.Bytes), EncodePdu(pdu))
            Dim lastError As Exception = Nothing
            Using udp As New UdpClient(m_Peer.AddressFamily)
                udp.Client.ReceiveTimeout = m_Timeout
                udp.Connect(m_Peer)
                For attempt As Integer = 0 To m_Retry
                    Try
                        udp.Send(message, message.Length)
                        Do
                            Dim from As IPEndPoint = Nothing
                            Dim answer As SnmpPacket = Decode(udp.Receive(from))
                            If answer IsNot Nothing AndAlso answer.Pdu.RequestId = pdu.RequestId Then Return answer
                        Loop
                    Catch ex As SocketException
                        lastError = ex
                    End Try
                Next
            End Using
            Throw New SnmpException("Request has reached maximum retries.", lastError)
        End Function

        Private Shared Function EncodePdu(pdu As Pdu) As Byte()
            ' Every binding is sent with a Null value whatever its Vb.Value holds, unlike
            ' SnmpSharpNet, which encodes each binding's own value; that is the same for a GET,
            ' but a PDU carrying values goes out with Null values here.
            Dim bindings As Byte() = Ber.Tlv(&H30, pdu.VbList.Select(Function(vb) Ber.Tlv(&H30, Ber.Tlv(6, Ber.OidContent(vb.Oid.Arcs)), Ber.Tlv(5))).ToArray())
            Return Ber.Tlv(CByte(pdu.Type), Ber.Int(pdu.RequestId), Ber.Int(pdu.ErrorStatus), Ber.Int(pdu.ErrorIndex), bindings)
        End Function

        ''' <summary>The packet in the datagram, or Nothing when it is no SNMP response.</summary>
        Private Shared Function Decode(data As Byte()) As SnmpPacket
            Try
                Dim msg As New Ber.Reader(Ber.Reader.Read(data, 0).Content)
                Dim version As SnmpVersion = CType(Ber.ToLong(msg.Next().Content), SnmpVersion)
                Dim community As Byte() = msg.Next().Content
                Dim p As Ber.Element = msg.Next()
                If p.Tag <> PduType.Response Then Return Nothing
                Dim body As New Ber.Reader(p.Content)
                Dim pdu As New Pdu(PduType.Response) With {.RequestId = CInt(Ber.ToLong(body.Next().Content)), .ErrorStatus = CInt(Ber.ToLong(body.Next().Content)), .ErrorIndex = CInt(Ber.ToLong(body.Next().Content))}
                Dim list As New Ber.Reader(body.Next().Content)
                While list.More
                    Dim vb As New Ber.Reader(list.Next().Content)
                    Dim oid As Ber.Element = vb.Next()
                    pdu.VbList.Add(New Vb With {.Oid = New Oid(String.Join(".", Ber.OidArcs(oid.Content))), .Value = Ber.Value(vb.Next())})
                End While
                Dim packet As SnmpPacket = If(version = SnmpVersion.Ver1, CType(New SnmpV1Packet(), SnmpPacket), New SnmpV2Packet())
                packet.Version = version : packet.Community = New OctetString(community) : packet.Pdu = pdu
                Return packet
            Catch ex As IndexOutOfRangeException
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>BER (basic encoding rules) as SNMP uses them.</summary>
    Friend Module Ber
        Friend Structure Element
            Public Tag As Byte
            Public Content As Byte()
        End Structure

        Friend Class Reader
            Private ReadOnly m_Data As Byte()
            Private m_Pos As Integer
            Public Sub New(data As Byte())
                m_Data = data
            End Sub
            Public ReadOnly Property More As Boolean
                Get
                    Return m_Pos < m_Data.Length
                End Get
            End Property
            Public Function [Next]() As Element
                Dim t As Element = Read(m_Data, m_Pos)
                Return t
            End Function
            ''' <summary>The TLV at pos; pos moves past it.</summary>
            Public Shared Function Read(data As Byte(), ByRef pos As Integer) As Element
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
                If pos + len > data.Length Then Throw New IndexOutOfRangeException()
                Dim content(len - 1) As Byte
                Array.Copy(data, pos, content, 0, len)
                pos += len
                Return New Element With {.Tag = tag, .Content = content}
            End Function
        End Class

        Friend Function Tlv(tag As Byte, ParamArray parts As Byte()()) As Byte()
            Dim content As Byte() = parts.SelectMany(Function(p) p).ToArray()
            Dim len As Byte()
            If content.Length < 128 Then
                len = {CByte(content.Length)}
            Else
                Dim b As Byte() = BitConverter.GetBytes(content.Length).Reverse().SkipWhile(Function(x) x = 0).ToArray()
                len = {CByte(&H80 Or b.Length)}.Concat(b).ToArray()
            End If
            Return {tag}.Concat(len).Concat(content).ToArray()
        End Function

        ''' <summary>An INTEGER: two's complement, fewest bytes.</summary>
        Friend Function Int(value As Long) As Byte()
            Dim b As New List(Of Byte)(BitConverter.GetBytes(value).Reverse())
            While b.Count > 1 AndAlso ((b(0) = 0 AndAlso b(1) < 128) OrElse (b(0) = 255 AndAlso b(1) >= 128))
                b.RemoveAt(0)
            End While
            Return Tlv(2, b.ToArray())
        End Function

        Friend Function ToLong(content As Byte()) As Long
            Dim v As Long = If(content.Length > 0 AndAlso content(0) >= 128, -1L, 0L)
            For Each b As Byte In content
                v = (v << 8) Or b
            Next
            Return v
        End Function

        Friend Function OidContent(arcs As Long()) As Byte()
            Dim out As New List(Of Byte) From {CByte(arcs(0) * 40 + arcs(1))}
            For Each arc As Long In arcs.Skip(2)
                Dim groups As New List(Of Byte) From {CByte(arc And 127)}
                arc >>= 7
                While arc > 0
                    groups.Insert(0, CByte((arc And 127) Or 128)) : arc >>= 7
                End While
                out.AddRange(groups)
            Next
            Return out.ToArray()
        End Function

        Friend Function OidArcs(content As Byte()) As List(Of Long)
            Dim arcs As New List(Of Long) From {content(0) \ 40, content(0) Mod 40}
            Dim v As Long = 0
            For Each b As Byte In content.Skip(1)
                v = (v << 7) Or (b And 127)
                If b < 128 Then arcs.Add(v) : v = 0
            Next
            Return arcs
        End Function

        Friend Function Value(t As Element) As AsnType
            Select Case t.Tag
                Case 2 : Return New Integer32(ToLong(t.Content))
                Case 4 : Return New OctetString(t.Content)
                Case 5 : Return New Null()
                Case 6 : Return New Oid(String.Join(".", OidArcs(t.Content)))
                Case &H40 : Return New IpAddress(New Net.IPAddress(t.Content).ToString())
            End Select
            ' Counters, gauges, time ticks and the v2c exceptions arrive here as AsnRaw, a type
            ' only this stub has, whereas SnmpSharpNet decodes them into its own classes
            ' (Counter32, Gauge32, TimeTicks, NoSuchObject and the like), so type checks against
            ' those classes never match here.
            Return New AsnRaw(t.Tag, t.Content)
        End Function
    End Module
End Namespace
