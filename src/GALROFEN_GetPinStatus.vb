' Pulls pin statuses from an SAP web service and applies them as status changes to the assigned
' work orders in the "FM" data source. Execute wraps ImportPinsFromSAP in one transaction.
' ImportPinsFromSAP builds the SAP-to-order status map, queries the Rundgang IDs, fetches their
' pins through the single- or multi-Rundgang endpoint, and hands them to ProcessRGPins. For each
' pin, SetPinStatus maps the SAP status, adjusts it for Nachbearbeitung and updates the order only
' on a real change, while LogResponse and LogRow record what was received. The ds field and the
' status map are shared state that Execute and InitStatusTranslation must set before the rest
' runs.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.Lib.FM
Imports TORTERIO.PM.BasicActivities.GALROFEN.SAP.PinStatus
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GALROFEN_GetPinStatus
    Inherits Activity

    ''' <summary>
    ''' Each setting is a workflow dependency property, so it can be set or bound on the activity;
    ''' the strings default to empty and UseMultiRGEndpoint to False.
    ''' </summary>
    Public Shared WebServiceUrlProperty As DependencyProperty = DependencyProperty.Register("WebServiceUrl", GetType(String), _
        GetType(GALROFEN_GetPinStatus), New PropertyMetadata(""))
    Public Shared WebServiceUserProperty As DependencyProperty = DependencyProperty.Register("WebServiceUser", GetType(String), _
        GetType(GALROFEN_GetPinStatus), New PropertyMetadata(""))
    Public Shared WebServicePwdProperty As DependencyProperty = DependencyProperty.Register("WebServicePwd", GetType(String), _
        GetType(GALROFEN_GetPinStatus), New PropertyMetadata(""))
    ''' <summary>
    ''' Comma-separated order status numbers; query rows whose order has one of these statuses are
    ''' filtered out before GetRundgangIDs collects the Rundgang IDs.
    ''' </summary>
    Public Shared IgnoredPinStatusProperty As DependencyProperty = DependencyProperty.Register("IgnoredPinStatus", GetType(String), _
          GetType(GALROFEN_GetPinStatus), New PropertyMetadata(""))
    ''' <summary>
    ''' True sends all Rundgang IDs in one multi request; False calls the web service once per ID.
    ''' </summary>
    Public Shared UseMultiRGEndpointProperty As DependencyProperty = DependencyProperty.Register("UseMultiRGEndpoint", GetType(Boolean), _
          GetType(GALROFEN_GetPinStatus), New PropertyMetadata(False))

    Public Property WebServiceUrl As String
        Get
            Return CStr(GetValue(WebServiceUrlProperty))
        End Get
        Set(value As String)
            SetValue(WebServiceUrlProperty, value)
        End Set
    End Property

    Public Property WebServiceUser As String
        Get
            Return CStr(GetValue(WebServiceUserProperty))
        End Get
        Set(value As String)
            SetValue(WebServiceUserProperty, value)
        End Set
    End Property

    Public Property WebServicePwd As String
        Get
            Return CStr(GetValue(WebServicePwdProperty))
        End Get
        Set(value As String)
            SetValue(WebServicePwdProperty, value)
        End Set
    End Property

    Public Property IgnoredPinStatus As String
        Get
            Return CStr(GetValue(IgnoredPinStatusProperty))
        End Get
        Set(value As String)
            SetValue(IgnoredPinStatusProperty, value)
        End Set
    End Property

    Public Property UseMultiRGEndpoint As Boolean
        Get
            Return CBool(GetValue(UseMultiRGEndpointProperty))
        End Get
        Set(value As Boolean)
            SetValue(UseMultiRGEndpointProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Set by Execute from the configuration service and used by every data access method below, so
    ''' ImportPinsFromSAP needs it assigned first.
    ''' </summary>
    Public ds As TORTERIODataSource

    ''' <summary>
    ''' Status numbers reported by SAP in Pinstat. Erhalten (10) and Fehler (99) get no translation,
    ''' so SetPinStatus skips such pins with a warning.
    ''' </summary>
    Public Enum SAPStatus
        Erhalten = 10
        Offen = 20
        Zugewiesen = 30
        Erledigt = 40
        Abgeschlossen = 50
        Fehler = 99
    End Enum

    ''' <summary>
    ''' Order status numbers as stored in statusnum. Nachbearbeitung and
    ''' AbgeschlossenZurNachbearbeitung are not values in the translation map; the latter is reached
    ''' only through the rework rule in SetPinStatus.
    ''' </summary>
    Public Enum RKVStatus
        Offen = 10010
        Erledigt = 444
        Zugewiesen = 500
        Abgeschlossen = 10050
        Nachbearbeitung = 10300
        AbgeschlossenZurNachbearbeitung = 10350
    End Enum

    ''' <summary>
    ''' Filled by InitStatusTranslation on each import and read by SetPinStatus.
    ''' </summary>
    Private SAPRKVStatus As Dictionary(Of SAPStatus, RKVStatus)


    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) _
                              As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' Without the configuration service nothing is imported and the activity still closes.
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        Dim logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(Wartung))

        If configService IsNot Nothing Then
            ds = configService.GetOrCreateDatasource("FM")
            Dim currentWorkflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Try
                ' All status updates and response logs share one transaction. Any exception,
                ' such as a failed web service call, rolls back the whole run and raises an
                ' error event.
                ds.BeginTransaction()
                ImportPinsFromSAP()
                ds.CommitTransaction()
            Catch ex As Exception
                ds.RollbackTransaction()
                If currentWorkflow IsNot Nothing Then
                    ' The failure is reported only as an event; without a workflow in the context,
                    ' no event is raised.
                    PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, ex, currentWorkflow.EventSenderId, currentWorkflow.Bereich, currentWorkflow.SubBereich)
                End If
            End Try

        End If

        ' Closed is returned after success and after a handled failure alike, so a failed import
        ' does not fault the workflow.
        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' The map must exist before ProcessRGPins runs, and the run IDs must be known before the web
    ''' service is called, so the three steps keep this order.
    ''' </summary>
    Public Sub ImportPinsFromSAP()
        InitStatusTranslation()

        Dim rundGangIDs As List(Of Guid) = GetRundgangIDs(ds)
        Dim pins As IEnumerable(Of ZpmRkvIf01) = GetPinStatus(rundGangIDs)
        ProcessRGPins(pins)
    End Sub

    Private Sub InitStatusTranslation()
        ' A fresh dictionary each time, so a repeated import does not hit duplicate keys on Add.
        ' Example: SAP 20 maps to 10010, 30 to 500, 40 to 444 and 50 to 10050.
        SAPRKVStatus = New Dictionary(Of SAPStatus, RKVStatus)
        SAPRKVStatus.Add(SAPStatus.Offen, RKVStatus.Offen)
        SAPRKVStatus.Add(SAPStatus.Erledigt, RKVStatus.Erledigt)
        SAPRKVStatus.Add(SAPStatus.Zugewiesen, RKVStatus.Zugewiesen)
        SAPRKVStatus.Add(SAPStatus.Abgeschlossen, RKVStatus.Abgeschlossen)
    End Sub

    Private Function GetRundgangIDs(ds As TORTERIODataSource) As List(Of Guid)
        ' Distinct yields each Rundgang ID once, so the single-Rundgang endpoint is called once
        ' per ID.
        Dim Sql = "Select distinct rund.id from di.API_Export_PinRundgang rund " &
                  "left join di.API_Export_Pins pins on pins.RG_ID = rund.ID " &
                  "left join qrr_ATV_Baumangel atv on atv.mangel_MANGEL_UID = pins.MANGEL_UID"
        If Not String.IsNullOrWhiteSpace(IgnoredPinStatus) Then
            Dim ignoredNums As New List(Of String)
            ' Each part is trimmed and must parse as an integer; other parts are dropped, and only
            ' the reformatted numbers reach the SQL text. Example: "10050, x ,444" gives " where
            ' atv.auftrag_StatusNum Not in ( 10050, 444 )". If no part parses, no filter is added.
            For Each part As String In IgnoredPinStatus.Split(","c)
                Dim num As Integer
                If Integer.TryParse(part.Trim(), num) Then ignoredNums.Add(num.ToString(Globalization.CultureInfo.InvariantCulture))
            Next
            If ignoredNums.Count > 0 Then
                ' A row without a matching order has a NULL status, for which NOT IN is not true,
                ' so such rows also drop out once the filter is present.
                Sql &= String.Format(" where atv.auftrag_StatusNum Not in ( {0} )", String.Join(", ", ignoredNums))
            End If
        End If
        Dim rundGangIDs As List(Of Guid) = (ds.RunQuery(Sql).AsEnumerable().Select(
            Function(row)
                Return CType(row("id"), Guid)
            End Function
        )).ToList()
        Return rundGangIDs
    End Function

    Private Sub ProcessRGPins(pins As IEnumerable(Of ZpmRkvIf01))
        'Wir verarbeiten nur den jeweils aktuellsten Status eines Pins
        Dim q3 As IEnumerable(Of ZpmRkvIf01) = pins.GroupBy(Function(pin) pin.Pinid).Select(
            Function(pinGroup) pinGroup.OrderByDescending(Function(pin) pin.Changed).First())


        ' One ID shared by every row LogRow writes in this run, so those rows can be grouped per
        ' import.
        Dim responseId = Guid.NewGuid()

        ' q3 is evaluated here. Example: pin A reported with Changed t1 and a later t2 is
        ' processed once, with its t2 entry. On equal Changed values, the entry that came first is
        ' kept, since OrderByDescending is stable.
        For Each pin As ZpmRkvIf01 In q3
            ' An exception from SetPinStatus ends the loop and reaches Execute, which rolls back
            ' all updates; a failure in LogRow is only logged and the loop goes on.
            SetPinStatus(pin)
            Try
                LogRow(pin, responseId)
            Catch ex As Exception
                LogHandler.LogError(Me.GetType(), ex.ToString())
            End Try
        Next
    End Sub

    Private Sub LogRow(pin As ZpmRkvIf01, responseId As Guid)
        ' Records the raw pin fields for every processed pin, whether or not its order was
        ' changed.
        Dim imp As New BLL.InsertUpateManager(ds, "di.PinStatusResponse")

        imp.AddDataParameter("rgid", pin.Rgid)
        imp.AddDataParameter("aduser", pin.Aduser)
        imp.AddDataParameter("created", pin.Created)
        imp.AddDataParameter("changed", pin.Changed)
        imp.AddDataParameter("qmnum", pin.Qmnum)
        imp.AddDataParameter("pinstat", pin.Pinstat)
        imp.AddDataParameter("pinid", pin.Pinid)
        imp.AddDataParameter("responseId", responseId)

        imp.PerformInsert()
    End Sub

    Private Sub SetPinStatus(pin As ZpmRkvIf01)
        ' A pin without an assigned work order, like a missing work order record, only logs a
        ' warning and skips the pin.
        Dim atvid As Integer = GetAuftragZuPin(pin)
        Dim atv = BLL.FMAuftragsverwaltung.GetAuftragFromID(ds, atvid)
        If atv Is Nothing Then
            LogHandler.LogWarn(Me.GetType(), String.Format("Auftrag für Pin {0} nicht vorhanden.", pin.Pinid))
            Exit Sub
        End If

        ' The stored statusnum is read as an RKVStatus, so it compares by number with the
        ' translated status below.
        Dim atvstatus As RKVStatus = atv("statusnum")
        ' Logged before the mapping check, so every pin with an existing order leaves a row
        ' holding the order status from before this run.
        LogResponse(pin, atvstatus)

        Dim newstatus As RKVStatus
        ' Pinstat is looked up in the map built by InitStatusTranslation; values not in the map
        ' leave the order unchanged.
        If Not SAPRKVStatus.TryGetValue(pin.Pinstat, newstatus) Then
            LogHandler.LogWarn(Me.GetType(), String.Format(
                "Auftrag {0} für Pin {1} nicht gesetzt, da SAP-Status {2} nicht gehandelt wird.", atvid, pin.Pinid, pin.Pinstat))
            Exit Sub
        End If

        ' Closing an order that is in rework keeps that context: 10300 plus closed becomes 10350,
        ' and an order already closed after rework (10350) reported closed again stays 10350.
        If (atvstatus = RKVStatus.Nachbearbeitung OrElse atvstatus = RKVStatus.AbgeschlossenZurNachbearbeitung) And newstatus = RKVStatus.Abgeschlossen Then
            newstatus = RKVStatus.AbgeschlossenZurNachbearbeitung
        End If

        ' Example: an order at 10350 with SAP 50 yields 10350 again, so nothing is written; an
        ' order at 10300 with SAP 50 yields 10350, which differs and is saved.
        If atvstatus = newstatus Then
            LogHandler.LogDebug(Me.GetType(), String.Format(
                "Auftrag {0} für Pin {1} nicht gesetzt, da keine Statusänderung (Status {2}).", atvid, pin.Pinid, newstatus))
            Exit Sub
        End If

        SetAuftragStatus(atvid, newstatus)
        LogHandler.LogInfo(Me.GetType(), String.Format(
            "Auftrag {0} für Pin {1} auf Status {2} gesetzt.", atvid, pin.Pinid, newstatus))
    End Sub

    Private Sub LogResponse(pin As ZpmRkvIf01, oldStatus As Integer)
        ' Goes to a different table than LogRow and holds the pin ID, the SAP status and the order
        ' status found before any change.
        Dim imp As New BLL.InsertUpateManager(ds, "di.API_PinStatusResponse")

        imp.AddDataParameter("mangel_UID", pin.Pinid)
        imp.AddDataParameter("sap_status", pin.Pinstat)
        imp.AddDataParameter("rkv_status", oldStatus)
        imp.AddCRParameters()
        imp.PerformInsert()
    End Sub

    Private Function GetAuftragZuPin(pin As ZpmRkvIf01) As Integer
        ' The pin is matched to an order through the MANGEL_UID column holding Pinid.
        Dim AssignedAtvId As Integer? = BLL.FMAuftragsverwaltung.GetAssignedAuftragID(ds, "MANGEL_UID", pin.Pinid)
        If Not AssignedAtvId.HasValue Then
            Return 0 ' no order has id 0, so SetPinStatus skips the pin with its warning
        End If
        Return CInt(AssignedAtvId)
    End Function

    Private Sub SetAuftragStatus(atvid As Integer, status As Integer)
        BLL.FMAuftragsverwaltung.UpdateAuftragStatus(ds, atvid, status, 0)
    End Sub

    Private Function GetPinStatus(rundGangIDs As IEnumerable(Of Guid)) As IEnumerable(Of ZpmRkvIf01)
        ' Each import builds a new client from the URL setting, with the user and password
        ' settings sent as network credentials.
        Dim ws As New ZPM_RKV_WS

        ws.Url = WebServiceUrl
        ws.Credentials = New System.Net.NetworkCredential(WebServiceUser, WebServicePwd)

        Dim pins As IEnumerable(Of ZpmRkvIf01)
        If UseMultiRGEndpoint Then
            pins = GetPinStatusMultiRG(rundGangIDs, ws)
        Else
            pins = GetPinStatusSingleRG(rundGangIDs, ws)
        End If

        Return pins
    End Function

    ''' <summary>
    ''' Sends one request per Rundgang ID and concatenates the responses in ID order; an empty ID
    ''' list makes no call and returns an empty list.
    ''' </summary>
    Private Shared Function GetPinStatusSingleRG(rundGangIDs As IEnumerable(Of Guid), ws As ZPM_RKV_WS) As IEnumerable(Of ZpmRkvIf01)
        Dim pins As New List(Of ZpmRkvIf01)
        For Each rgid As Guid In rundGangIDs
            Dim request As New ZpmRkvWsPinsStatus With {.IvRgid = rgid.ToString()}
            Dim response As ZpmRkvWsPinsStatusResponse = ws.ZpmRkvWsPinsStatus(request)
            pins.AddRange(response.EtZpmRkvIf01)
        Next
        Return pins
    End Function

    Private Shared Function GetPinStatusMultiRG(rundGangIDs As IEnumerable(Of Guid), ws As ZPM_RKV_WS) As IEnumerable(Of ZpmRkvIf01)
        Dim responses As New Dictionary(Of Guid, ZpmRkvWsPinsStatusResponse)

        Dim requestMulti As New ZpmRkvWsPinsStatusMulti()
        ' All IDs go into one request as strings, so a single web service call covers every
        ' Rundgang; its pin array is returned as is.
        Dim rgids = rundGangIDs.Select(Function(rgID) New ZpmRkvWsRgid With {.Rgid = rgID.ToString()})
        requestMulti.ItRgid = rgids.ToArray()

        Dim responseMulti As ZpmRkvWsPinsStatusMultiResponse = ws.ZpmRkvWsPinsStatusMulti(requestMulti)
        Return responseMulti.EtZpmRkvIf01
    End Function

    ''' <summary>
    ''' Writes each response to its own XML file, named from its key and the current time; an
    ''' existing file with the same name is overwritten.
    ''' </summary>
    Private Sub DebugResponses(responses As Dictionary(Of Guid, ZpmRkvWsPinsStatusResponse))
        LogHandler.LogInfo(Me.GetType(), String.Format("Habe {0} Responses", responses.Count))

        For Each response In responses
            Dim sr As New System.Xml.Serialization.XmlSerializer(GetType(ZpmRkvWsPinsStatusResponse))
            Using writer As New System.IO.StreamWriter(String.Format("C:\temp\pinstatus_{0}_{1}.xml", response.Key, Now().ToString("yyyyMMddhhmmss")))
                Using xmlOut As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(writer)
                    sr.Serialize(xmlOut, response.Value)
                End Using
            End Using
        Next
    End Sub
End Class
