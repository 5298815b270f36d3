' Runs as a workflow activity that pulls pin statuses from a web service and uses them to update
' the status of the orders linked to those pins. Execute opens the "FM" datasource and wraps the
' whole run in one transaction. ImportPinsFromSAP then runs in a fixed order: it fills the status
' translation table, reads round IDs from the database, fetches the pins for those rounds, and
' keeps only the newest record for each pin. SetPinStatus maps each pin's SAPStatus code to an
' RKVStatus and writes it to the assigned order, and the responses are logged to two tables along
' the way. The ds and SAPRKVStatus fields carry state between these steps, so both must be set
' before any pin is processed.
Imports TORTERIO.XMLStructure
Imports log4net
Imports RKVView.BLL
Imports System.Workflow.ComponentModel
Imports TORTERIO.PM.BasicActivities.GALROFEN.SAP.TEST
Imports System.Net
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' The dependency properties below hold the activity's configuration, so a workflow can set or bind
''' them, and each defaults to an empty string or False.
''' </summary>
<Serializable()> _
Public Class GALROFEN_GetPinStatus_TestSystem
    Inherits Activity

#Region "Properties"

    ''' <summary>
    ''' GetPinStatus assigns this value to the proxy's Url on every run.
    ''' </summary>
    Public Shared WebServiceUrlProperty As DependencyProperty = DependencyProperty.Register("WebServiceUrl", GetType(System.String), GetType(GALROFEN_GetPinStatus_TestSystem), New PropertyMetadata(""))

    Public Property WebServiceUrl() As String
        Get
            Return CType(GetValue(WebServiceUrlProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUrlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The user and password are combined into a NetworkCredential for the proxy.
    ''' </summary>
    Public Shared WebServiceUserProperty As DependencyProperty = DependencyProperty.Register("WebServiceUser", GetType(System.String), GetType(GALROFEN_GetPinStatus_TestSystem), New PropertyMetadata(""))

    Public Property WebServiceUser() As String
        Get
            Return CType(GetValue(WebServiceUserProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUserProperty, value)
        End Set
    End Property

    Public Shared WebServicePwdProperty As DependencyProperty = DependencyProperty.Register("WebServicePwd", GetType(System.String), GetType(GALROFEN_GetPinStatus_TestSystem), New PropertyMetadata(""))

    Public Property WebServicePwd() As String
        Get
            Return CType(GetValue(WebServicePwdProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(WebServicePwdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds a comma-separated list of order status numbers, and parts that are not integers are
    ''' dropped. For example, "40, x,50" becomes the filter "Not in ( 40,50 )".
    ''' </summary>
    Public Shared IgnoredPinStatusProperty As DependencyProperty = DependencyProperty.Register("IgnoredPinStatus", GetType(System.String), GetType(GALROFEN_GetPinStatus_TestSystem), New PropertyMetadata(""))

    Public Property IgnoredPinStatus() As String
        Get
            Return CType(GetValue(IgnoredPinStatusProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(IgnoredPinStatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When True, all rounds are sent in one batch request; when False, there is one request per
    ''' round.
    ''' </summary>
    Public Shared UseMultiRGEndpointProperty As DependencyProperty = DependencyProperty.Register("UseMultiRGEndpoint", GetType(System.Boolean), GetType(GALROFEN_GetPinStatus_TestSystem), New PropertyMetadata(False))

    Public Property UseMultiRGEndpoint() As Boolean
        Get
            Return CType(GetValue(UseMultiRGEndpointProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(UseMultiRGEndpointProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Execute assigns this field, so a direct call to ImportPinsFromSAP needs ds to be set first.
    ''' </summary>
    Public ds As TORTERIODataSource
    ''' <summary>
    ''' Only four SAPStatus codes get an entry here, so pins reporting Erhalten or Fehler are
    ''' skipped by SetPinStatus.
    ''' </summary>
    Dim SAPRKVStatus As Dictionary(Of SAPStatus, RKVStatus)

    ''' <summary>
    ''' Execute returns Closed in every case: on success, after a rollback, and when no
    ''' configuration service is available. Exceptions do not reach the workflow runtime.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim logger As ILog = LogManager.GetLogger(GetType(Wartung))

        If Not configService Is Nothing Then
            ds = configService.GetOrCreateDatasource("FM")

            ' The workflow may be Nothing, and it is used only to address the error event.
            Dim wf As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try
                ' All order updates and log rows for a run share this transaction, so an exception
                ' from any SetPinStatus call undoes the whole run.
                ds.BeginTransaction()

                ImportPinsFromSAP()

                ds.CommitTransaction()
            Catch ex As Exception
                ds.RollbackTransaction()
                If Not wf Is Nothing Then
                    ' When no workflow is found, nothing beyond the rollback records the failure.
                    PMClient.CreateErrorEvent(ds, ex, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                End If
            End Try

        End If
        Return ActivityExecutionStatus.Closed
    End Function

#Region "Non Workflow Methods"
    Public Sub ImportPinsFromSAP()
        ' The table is rebuilt before each import, because SetPinStatus reads it for every pin.
        InitStatusTranslation()
        Dim rundGangIDs = GetRundgangIDs(ds) 'Rundgänge sammeln, welche Pins haben, die nicht abgeschlossen wurden.
        Dim pins = GetPinStatus(rundGangIDs)
        ProcessRGPins(pins)
    End Sub

    Private Sub InitStatusTranslation()
        SAPRKVStatus = New Dictionary(Of SAPStatus, RKVStatus)
        SAPRKVStatus.Add(SAPStatus.Offen, RKVStatus.Offen)
        SAPRKVStatus.Add(SAPStatus.Erledigt, RKVStatus.Erledigt)
        SAPRKVStatus.Add(SAPStatus.Zugewiesen, RKVStatus.Zugewiesen)
        SAPRKVStatus.Add(SAPStatus.Abgeschlossen, RKVStatus.Abgeschlossen)
    End Sub

    Private Function GetRundgangIDs(ds As TORTERIODataSource) As List(Of Guid)
        ' The distinct keyword collapses a round with many pins to a single ID. With no ignore
        ' list, every round row in the left-joined result is returned.
        Dim sql = <sql><![CDATA[Select distinct rund.id from di.API_Export_PinRundgang rund left join di.API_Export_Pins pins on pins.RG_ID = rund.ID left join qrr_ATV_Baumangel atv on atv.mangel_MANGEL_UID = pins.MANGEL_UID]]></sql>.Value
        'Die dort offenen sind so selektiert.
        If Not String.IsNullOrWhiteSpace(Me.IgnoredPinStatus) Then
            Dim ignoredStatus As New List(Of String)
            For Each part In IgnoredPinStatus.Split(","c)
                Dim statusNum As Integer
                ' Each part is parsed and written back as an integer, so only digits and commas
                ' are appended to the SQL text.
                If Integer.TryParse(part.Trim(), statusNum) Then ignoredStatus.Add(statusNum.ToString())
            Next
            ' If every part fails to parse, no where clause is added.
            If ignoredStatus.Count > 0 Then
                sql = sql & " where atv.auftrag_StatusNum Not in ( " & String.Join(",", ignoredStatus) & " )"
            End If
        End If

        Return ds.RunQuery(sql).AsEnumerable().Select(Function(row) CType(row.Item("id"), System.Guid)).ToList
    End Function

    Private Sub ProcessRGPins(pins As IEnumerable(Of ZpmRkvIf01))
        ' Keeps one record per Pinid, namely the one with the greatest Changed value. If a pin has
        ' records changed at t1 and t2 with t2 later, only t2 is kept.
        Dim latestPins = pins.GroupBy(Function(pin) pin.Pinid).Select(Function(pinGroup) pinGroup.OrderByDescending(Function(pin) pin.Changed).First)
        'zwischen SAP-Status und RKV-Status muss differenziert werden!
        'Durchlauf über pins, RKV-Auftrag raussuchen / Status überprüfen & ggf. Status ändern
        Dim responseId = Guid.NewGuid
        ' One responseId is shared by all rows logged in this run, which lets them be queried
        ' together.
        For Each pin In latestPins
            ' SetPinStatus is outside the Try, so its exceptions abort the run, while a failed
            ' LogRow is only logged.
            SetPinStatus(pin)
            Try
                LogRow(pin, responseId)
            Catch ex As Exception
                LogHandler.LogError(Me.GetType, ex.ToString)
            End Try
        Next
    End Sub

    Private Sub LogRow(pin As ZpmRkvIf01, responseId As Guid)
        'Logging of request.
        Dim im1 As New InsertUpateManager(Me.ds, "di.PinStatusResponse")
        im1.AddDataParameter("rgid", pin.Rgid)
        im1.AddDataParameter("aduser", pin.Aduser)
        im1.AddDataParameter("created", pin.Created)
        im1.AddDataParameter("changed", pin.Changed)
        im1.AddDataParameter("qmnum", pin.Qmnum)
        im1.AddDataParameter("pinstat", pin.Pinstat)
        im1.AddDataParameter("pinid", pin.Pinid)
        im1.AddDataParameter("responseId", responseId)

        im1.PerformInsert()
    End Sub

    Private Sub SetPinStatus(pin As ZpmRkvIf01)
        ' A pin without an assigned order, like a missing order record, only logs a warning and
        ' is skipped.
        Dim atvid As Integer = GetAuftragZuPin(pin)
        ' When no order is assigned, GetAuftragZuPin returns 0 and this lookup yields Nothing.
        Dim rKVAuftrag = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftragFromID(ds, atvid)
        If rKVAuftrag Is Nothing Then
            LogHandler.LogWarn(Me.GetType, $"Auftrag für Pin {pin.Pinid} nicht vorhanden.")
            Exit Sub 'Auftrag existiert nicht.
        End If

        Dim oldRKVStatus As RKVStatus = CInt(rKVAuftrag.Item("statusnum"))
        ' The response is recorded before the mapping and equality checks, so unmapped and
        ' unchanged pins are logged too, but pins without an order are not.
        LogResponse(pin, oldRKVStatus)

        Dim newStatus As RKVStatus
        ' For example, Pinstat 40 maps to Erledigt and becomes RKVStatus 444, while Pinstat 10 has
        ' no entry and the pin is skipped.
        If (Not Me.SAPRKVStatus.TryGetValue(CInt(pin.Pinstat), newStatus)) Then
            LogHandler.LogWarn(Me.GetType, $"Auftrag {atvid} für Pin {pin.Pinid} nicht gesetzt, da SAP-Status {pin.Pinstat} nicht gehandelt wird.")
            Exit Sub
        End If

        ' An order in Nachbearbeitung that SAP reports as closed gets its own closing status
        ' instead of plain Abgeschlossen, and one already closed that way keeps it. This runs
        ' before the equality check, so a repeated close changes nothing.
        If (oldRKVStatus = RKVStatus.Nachbearbeitung OrElse oldRKVStatus = RKVStatus.AbgeschlossenZurNachbearbeitung) And newStatus = RKVStatus.Abgeschlossen Then
            newStatus = RKVStatus.AbgeschlossenZurNachbearbeitung
        End If

        ' For example, an order at 10300 with Pinstat 50 becomes 10350 and is updated. An order
        ' already at 10350 with Pinstat 50 stays at 10350 and is skipped here.
        If (oldRKVStatus = newStatus) Then
            LogHandler.LogDebug(Me.GetType, $"Auftrag {atvid} für Pin {pin.Pinid} nicht gesetzt, da keine Statusänderung (Status {newStatus}).")
            Exit Sub
        End If

        SetAuftragStatus(atvid, newStatus)
        LogHandler.LogInfo(Me.GetType, $"Auftrag {atvid} für Pin {pin.Pinid} auf Status {newStatus} gesetzt.")
    End Sub

    Private Sub LogResponse(pin As ZpmRkvIf01, oldStatus As Integer)
        'Logging of request.
        Dim im1 As New InsertUpateManager(Me.ds, "di.API_PinStatusResponse")
        ' The Pinid is stored as mangel_UID, and rkv_status holds the order's status before any
        ' change.
        im1.AddDataParameter("mangel_UID", pin.Pinid)
        im1.AddDataParameter("sap_status", pin.Pinstat)
        im1.AddDataParameter("rkv_status", oldStatus)
        im1.AddCRParameters()
        im1.PerformInsert()
    End Sub

    Private Function GetAuftragZuPin(pin As ZpmRkvIf01) As Integer
        ' The assigned order is found by matching the MANGEL_UID column against the pin's Pinid.
        Dim atvid = FMAuftragsverwaltung.GetAssignedAuftragID(Me.ds, "MANGEL_UID", pin.Pinid)
        If Not atvid.HasValue Then
            Return 0 ' no order has id 0, so SetPinStatus skips the pin with its warning
        End If
        Return atvid.Value
    End Function

    Private Sub SetAuftragStatus(atvid As Integer, status As Integer)
        TORTERIO.BLL.FMAuftragsverwaltung.UpdateAuftragStatus(Me.ds, atvid, status, 0)
    End Sub

    Private Function GetPinStatus(rundGangIDs As IEnumerable(Of Guid)) As IEnumerable(Of ZpmRkvIf01)
        ' A new proxy is built on every run, so changes to the properties take effect on the next
        ' execution.
        Dim ws As ZPM_RKV_WS = New ZPM_RKV_WS()
        ws.Url = Me.WebServiceUrl
        ws.Credentials = New NetworkCredential(Me.WebServiceUser, Me.WebServicePwd)

        If UseMultiRGEndpoint Then
            Return GetPinStatusMultiRG(rundGangIDs, ws)
        Else
            Return GetPinStatusSingleRG(rundGangIDs, ws)
        End If
    End Function

    ''' <summary>
    ''' The calls run one after another in round order. If any call fails, the exception ends the
    ''' whole import.
    ''' </summary>
    Private Shared Function GetPinStatusSingleRG(rundGangIDs As IEnumerable(Of Guid), ws As ZPM_RKV_WS) As IEnumerable(Of ZpmRkvIf01)
        Dim results As New List(Of ZpmRkvIf01)
        For Each rgID In rundGangIDs
            Dim request As New ZpmRkvWsPinsStatus With {.IvRgid = rgID.ToString()}
            Dim response As ZpmRkvWsPinsStatusResponse = ws.ZpmRkvWsPinsStatus(request)
            results.AddRange(response.EtZpmRkvIf01)
        Next
        Return results
    End Function
    ''' <summary>
    ''' All round IDs go out in a single request, and an empty list still produces one call with an
    ''' empty array.
    ''' </summary>
    Private Shared Function GetPinStatusMultiRG(rundGangIDs As IEnumerable(Of Guid), ws As ZPM_RKV_WS) As IEnumerable(Of ZpmRkvIf01)
        Dim request As New ZpmRkvWsPinsStatusMulti
        request.ItRgid = (From rgID In rundGangIDs
                    Select New ZpmRkvWsRgid With {.Rgid = rgID.ToString}).ToArray

        Return ws.ZpmRkvWsPinsStatusMulti(request).EtZpmRkvIf01
    End Function

    ''' <summary>
    ''' Writes each response to its own XML file, with a file name built from the dictionary key and
    ''' the current time.
    ''' </summary>
    Private Sub DebugResponses(responses As Dictionary(Of Guid, ZpmRkvWsPinsStatusResponse))
        LogHandler.LogInfo(Me.GetType(), $"Habe {responses.Count} Responses")

        For Each response In responses
            Dim xmlserializer As XmlSerializer = New XmlSerializer(GetType(ZpmRkvWsPinsStatusResponse))
            Using writer As New StreamWriter($"C:\temp\pinstatus_{response.Key}_{Now.ToString("yyyyMMddhhmmss")}.xml")
                Using xmlWriter As XmlWriter = XmlWriter.Create(writer)
                    xmlserializer.Serialize(xmlWriter, response.Value)
                End Using
            End Using
        Next
    End Sub
#End Region

#Region "Mappings"
    ''' <summary>
    ''' Quelle: Nicht veröffentliches Dokument
    ''' </summary>
    Public Enum SAPStatus
        ''' <summary>
        ''' These are the numeric codes that arrive in Pinstat, and CInt turns them into keys for
        ''' SAPRKVStatus.
        ''' </summary>
        Erhalten = 10
        Offen = 20
        Zugewiesen = 30
        Erledigt = 40
        Abgeschlossen = 50
        Fehler = 99
    End Enum

    Public Enum RKVStatus
        ''' <summary>
        ''' These values are compared with the order's statusnum column. The two Nachbearbeitung
        ''' values never come from the translation table; only the closing rule in SetPinStatus
        ''' produces AbgeschlossenZurNachbearbeitung.
        ''' </summary>
        Offen = 10010
        Erledigt = 444
        Zugewiesen = 500
        Abgeschlossen = 10050
        Nachbearbeitung = 10300
        AbgeschlossenZurNachbearbeitung = 10350
    End Enum


#End Region

End Class
