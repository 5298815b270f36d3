' Reads ink cartridge fill levels from a plotter over SNMP and writes them as logged node values
' for the plotter's HID. The workflow activity ReadPlotterInkStatus takes the HID, IP address and
' SNMP object identifier from its dependency properties and calls GetRolandineStatusInternal to
' fetch one status string. The RoliStatus constructor splits that string into fields and decodes
' the fill block into eight integers. The activity then creates one node per cartridge slot and
' stores each raw level with a timestamp. Slot order is fixed by InkCartRidgeOrder, so index i
' means the same cartridge in the status string, the enum name and the node name.
Imports System.Workflow.ComponentModel

Public Class ReadPlotterInkStatus
    Inherits Activity
    ''' <summary>
    ''' Each of the three string properties defaults to an empty string, which Execute treats as
    ''' unset and refuses to run with.
    ''' </summary>
    Public Shared PlotterHIDProperty As DependencyProperty = DependencyProperty.Register("PlotterHID", GetType(String), GetType(ReadPlotterInkStatus), New PropertyMetadata(""))
    Public Shared IPAddressProperty As DependencyProperty = DependencyProperty.Register("IPAddress", GetType(String), GetType(ReadPlotterInkStatus), New PropertyMetadata(""))
    Public Shared SNMPEndpointProperty As DependencyProperty = DependencyProperty.Register("SNMPEndpoint", GetType(String), GetType(ReadPlotterInkStatus), New PropertyMetadata(""))
    ''' <summary>
    ''' Runs the whole read and store cycle once; when no DefaultConfigurationService is available
    ''' it does nothing and still reports Closed.
    ''' </summary>
    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigurationService IsNot Nothing Then
            ' All three values are needed: the IP and endpoint address the SNMP query, and the HID
            ' names the nodes. A missing one ends the activity as Faulting before any network or
            ' database work.
            If GetValue(PlotterHIDProperty) = "" OrElse GetValue(IPAddressProperty) = "" OrElse GetValue(SNMPEndpointProperty) = "" Then
                LogHandler.LogError(GetType(ReadPlotterInkStatus), "ReadPlotterInkStatus: PlotterHID, IPAddress or SNMPEndpoint is not set")
                Return ActivityExecutionStatus.Faulting
            End If

            Dim ds As XMLStructure.TORTERIODataSource
            ds = _ConfigurationService.GetOrCreateDatasource("FM")
            ' DataInterface must be bound to the FM data source before any of the node calls in
            ' the loop below.
            ADECommon.DataInterface.InitDataSource(ds)

            Dim LogGuid As String
            LogGuid = "77910B76-B8F9-422B-9E94-1DE5BE752D41"

            Dim _PlotterHID As Object
            Dim _IPAddress As Object
            Dim _SnmpEndpoint As Object

            _PlotterHID = GetValue(PlotterHIDProperty)
            _IPAddress = GetValue(IPAddressProperty)
            _SnmpEndpoint = GetValue(SNMPEndpointProperty)

            ' One SNMP request yields the full status, and its decoded CartRidgeFillState holds
            ' the raw counts stored below.
            Dim _FillStates = RolandineExtensions.GetRolandineStatusInternal(ds, CStr(_IPAddress), CStr(_SnmpEndpoint)).CartRidgeFillState
            Dim FillPercentages = RolandineExtensions.RoliStatus.GetCartRidgeFillStatusPercentages(_FillStates)

            ' Eight passes, one per InkCartRidgeOrder value from LC (0) to Mt (7).
            For i = 0 To 7
                Dim _NodeName As Object
                ' The enum name gives the slot tag, so i = 0 with HID P1 gives
                ' DOX_COLUMVALUE_PlotterInk_LC_P1, and each plotter gets its own eight node names.
                _NodeName = "DOX_COLUMVALUE_PlotterInk_" & CType(i, RolandineExtensions.RoliStatus.InkCartRidgeOrder).ToString.ToUpper & "_" & _PlotterHID
                Dim _NodeID As Integer
                _NodeID = ADECommon.DataInterface.CreateNode(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), CStr(_NodeName), "", "", ADECommon.LogValueTypes.Integer, ADECommon.NodeTypes.Table)
                ' The node is tied to the plotter HID, and the node that GetAssignedNode returns
                ' for that HID is the one whose unit is set below.
                ADECommon.DataInterface.AssignNodeToHID(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), CInt(_NodeID), CStr(_PlotterHID), 2)
                Dim _assignedNode As ADECommon.Node = ADECommon.DataInterface.GetAssignedNode(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), CStr(_PlotterHID), 2)
                ' Slot 7 (Mt) is the only one counted in a different unit, matching the separate
                ' read of index 7 in GetCartRidgeFillStatus.
                If i = 7 Then
                    ADECommon.DataInterface.SetNodeUnit(New Guid(LogGuid), _assignedNode.NodeId, 13) 'In Liter
                Else
                    ADECommon.DataInterface.SetNodeUnit(New Guid(LogGuid), _assignedNode.NodeId, 12) 'In Ml
                End If

                ' The raw fill count for slot i is stored with the current time; rounding to two
                ' decimals leaves an integer count unchanged.
                ADECommon.DataInterface.SetNodeValue(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), _NodeID, ADECommon.LogValueTypes.Real, Math.Round(CDec(_FillStates(i)), 2), Nothing, Now())
            Next
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class


Public Class RolandineExtensions
    ''' <summary>
    ''' Sends one SNMP v1 GET with the community string public to UDP port 161 of the given address,
    ''' waiting 2000 ms per try with up to 40 retries. The value of the first returned variable
    ''' binding is parsed as a RoliStatus.
    ''' </summary>
    Public Shared Function GetRolandineStatusInternal(ds As XMLStructure.TORTERIODataSource, ipaddress As String, snmpEndpoint As String) As RoliStatus
        Dim comm As New SnmpSharpNet.OctetString("public")
        Dim param As New SnmpSharpNet.AgentParameters(comm)
        param.Version = 0
        Dim ip As New SnmpSharpNet.IpAddress(ipaddress)
        Dim target As New SnmpSharpNet.UdpTarget(ip, 161, 2000, 40)
        Dim pdu As New SnmpSharpNet.Pdu(SnmpSharpNet.PduType.Get)

        pdu.VbList.Add(snmpEndpoint)
        Dim response As SnmpSharpNet.SnmpV1Packet = target.Request(pdu, param)

        Dim _status As New RoliStatus(response.Pdu.VbList(0).Value.ToString)

        Return _status
    End Function

    ''' <summary>
    ''' Holds the fields of one semicolon separated status string of key:value pairs, and decodes
    ''' the Status field into cartridge fill levels.
    ''' </summary>
    Public Class RoliStatus

        Public Property MFG As String
        Public Property CMD As String
        Public Property DES As String 'Rolands designation
        Public Property Device_Class As String
        Public Property VER As String
        Public Property Status As String
        Public Property SID As String
        Public Property Mode As String
        Public Property FMI As String
        Public Property LASTEVENT As String
        ''' <summary>
        ''' Index order of the eight cartridge slots; both the Status decoding and the node names
        ''' rely on these numeric values.
        ''' </summary>
        Public Enum InkCartRidgeOrder
            LC = 0 'Light Cyan
            C = 1 'Cyan
            LM = 2 'Light Magenta
            M = 3 'Magenta
            Y = 4 'Yellow
            K = 5 'Black
            Wh = 6 'White
            Mt = 7 'Matt Vanish
        End Enum
        ''' <summary>
        ''' Eight raw fill counts, filled by ResolveStatus from the Status field.
        ''' </summary>
        Public Property CartRidgeFillState As Integer()
        ''' <summary>
        ''' Splits on ';' and then ':'. Keys match without regard to case, unknown keys are skipped,
        ''' and a repeated key keeps its last value. A value that itself contains ':' keeps only the
        ''' part before it. A known key without ':' throws, since values(1) does not exist. Status
        ''' must be present because ResolveStatus indexes into it.
        ''' </summary>
        Public Sub New(statusstr As String)
            Dim items = statusstr.Split(";")
            For Each item In items
                Dim values = item.Split(":")
                Select Case values(0).ToLower
                    Case "mfg"
                        MFG = values(1)
                    Case "cmd"
                        CMD = values(1)
                    Case "des"
                        DES = values(1)
                    Case "class"
                        Device_Class = values(1)
                    Case "ver"
                        VER = values(1)
                    Case "status"
                        Status = values(1)
                    Case "sid"
                        SID = values(1)
                    Case "mode"
                        Mode = values(1)
                    Case "fmi"
                        FMI = values(1)
                    Case "lastevent"
                        LASTEVENT = values(1)
                End Select
            Next
            ResolveStatus(Status)
        End Sub
        ''' <summary>
        ''' Reads fixed positions of the Status string: character 12 says whether per-cartridge
        ''' states follow, and positions 95 to 126 hold the fill levels. The string must therefore
        ''' be at least 127 characters long or Substring throws.
        ''' </summary>
        Public Function ResolveStatus(inputstr As String)
            Dim messages As New List(Of String)

            Select Case inputstr(12)
                Case "4", "2" 'Check if cartridge is in place
                    ' The eight per-cartridge state characters start at position 47 (10 * 4 + 7).
                    Dim index = 10 * 4 + 7
                    messages.AddRange(GetCartRidgeStatus(inputstr.Substring(index, 8)))
            End Select
            'pos 10 Fillstatus available 0, 1
            Select Case inputstr(10)
                Case Else
                    ' Only Case Else exists, so the fill levels are decoded whatever character 10
                    ' holds.
                    CartRidgeFillState = GetCartRidgeFillStatus(inputstr.Substring(95, 32))
            End Select
        End Function

        ''' <summary>
        ''' Turns eight state characters, one per slot in InkCartRidgeOrder order, into messages:
        ''' '4' reports empty, '2' missing, and anything else adds nothing. For example 00400020
        ''' gives Cartridge Empty: LM and Cartridge Missing: Wh.
        ''' </summary>
        Public Function GetCartRidgeStatus(inputstr As String) As List(Of String)
            Dim messages As New List(Of String)
            For i = 0 To 7
                Dim state = inputstr(i)
                Dim colour As String = System.Enum.GetName(GetType(InkCartRidgeOrder), i)
                Select Case state
                    Case "4"
                        messages.Add("Cartridge Empty: " & colour)
                    Case "2"
                        messages.Add("Cartridge Missing: " & colour)
                End Select
            Next

            Return messages
        End Function


        ''' <summary>
        ''' Reads eight groups of four hex digits, one per slot; for example a group 01AE becomes
        ''' 430. Slot 7 is read by a separate statement but by the same rule.
        ''' </summary>
        Public Function GetCartRidgeFillStatus(fillstates As String) As Integer()
            Dim fillLevel(7) As Integer
            For i = 0 To fillLevel.Length - 2
                Dim fill = Convert.ToInt64(fillstates.Substring(i * 4, 4), 16)
                fillLevel(i) = fill
            Next
            'Special for ink 7 (liter based)
            Dim fillLi = Convert.ToInt64(fillstates.Substring(7 * 4, 4), 16)
            fillLevel(7) = fillLi

            Return fillLevel
        End Function
        ''' <summary>
        ''' Same split into four-digit hex groups as GetCartRidgeFillStatus, with each group then
        ''' turned into a percentage; the string needs at least 32 characters.
        ''' </summary>
        Public Shared Function GetCartRidgeFillStatusPercentages(fillstates As String) As Integer()
            Dim FillPercentage(7) As Integer

            For i = 0 To FillPercentage.Length - 1
                Dim fillRaw = Convert.ToInt64(fillstates.Substring(i * 4, 4), 16)

                FillPercentage(i) = GetCartRidgeFillStatusPercentage(fillRaw, i)
            Next

            Return FillPercentage
        End Function
        ''' <summary>
        ''' Takes already decoded counts; the array needs at least eight entries.
        ''' </summary>
        Public Shared Function GetCartRidgeFillStatusPercentages(fillstates() As Integer) As Integer()
            Dim FillPercentage(7) As Integer

            For i = 0 To FillPercentage.Length - 1
                FillPercentage(i) = GetCartRidgeFillStatusPercentage(fillstates(i), i)
            Next

            Return FillPercentage
        End Function
        ''' <summary>
        ''' Full scale is 200 for Mt and 430 for every other slot. The Double result is rounded to
        ''' Integer on return, which rounds halves to even. For example 215 on slot C gives 50, and
        ''' 150 on Mt gives 75.
        ''' </summary>
        Public Shared Function GetCartRidgeFillStatusPercentage(fillstate As Integer, cartridge As InkCartRidgeOrder) As Integer


            Select Case cartridge
                Case InkCartRidgeOrder.Mt
                    Return (fillstate / 200) * 100
                Case Else
                    Return (fillstate / 430) * 100
            End Select
        End Function
    End Class

End Class
