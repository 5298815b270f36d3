' Stages inspection rounds and their pins with a stored procedure, sends each unexported round
' with its pins to a SOAP service, and stores what the service returns. Everything runs through
' one "FM" data source inside one transaction: staging, then export, then the export-date stamp.
' The export also writes comments onto the pins' defects and writes the returned number onto the
' linked orders. Any exception rolls back the database work and is reported as an error event. The
' service URL and credentials come from the three dependency properties, so they must be set
' before the activity runs.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports System.Web.Services
Imports System.Data.Common
Imports TORTERIO.XMLStructure.BestellWesen.RA
Imports TORTERIO.PM.Defaults
Imports System.Data.OleDb
Imports Spire.DataExport
Imports TORTERIO.Classes
Imports TORTERIO.XMLStructure.BestellWesen
Imports TORTERIO.PM.Runtime
Imports TORTERIO.BLL.Documents
Imports System.Web

<Serializable()>
Public Class GALROFEN_ExportPins_TestSystem
    Inherits Activity


    ''' <summary>
    ''' The dependency property lets the workflow designer bind or set the URL; it defaults to an
    ''' empty string. ExportAPIDataToSAP reads it when it builds the service client.
    ''' </summary>
    Public Shared WebServiceUrlProperty As DependencyProperty = DependencyProperty.Register("WebServiceUrl", GetType(System.String), GetType(GALROFEN_ExportPins_TestSystem), New PropertyMetadata(""))

    Public Property WebServiceUrl() As String
        Get
            Return CStr(GetValue(WebServiceUrlProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUrlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passed as the user name of the NetworkCredential on the service client.
    ''' </summary>
    Public Shared WebServiceUserProperty As DependencyProperty = DependencyProperty.Register("WebServiceUser", GetType(System.String), GetType(GALROFEN_ExportPins_TestSystem), New PropertyMetadata(""))

    Public Property WebServiceUser() As String
        Get
            Return CStr(GetValue(WebServiceUserProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUserProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passed as the password of the NetworkCredential on the service client.
    ''' </summary>
    Public Shared WebServicePwdProperty As DependencyProperty = DependencyProperty.Register("WebServicePwd", GetType(System.String), GetType(GALROFEN_ExportPins_TestSystem), New PropertyMetadata(""))

    Public Property WebServicePwd() As String
        Get
            Return CStr(GetValue(WebServicePwdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServicePwdProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Returns Closed whether the export succeeded or failed, so a failure shows only as an error
    ''' event. If no DefaultConfigurationService is available, the activity does nothing.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim usercfgService As DefaultConfigurationService = Nothing
        usercfgService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Wartung))

        If Not [usercfgService] Is Nothing Then
            ' Every step below takes this same data source, so all of their writes share its
            ' transaction.
            Dim ds As XMLStructure.TORTERIODataSource = [usercfgService].GetOrCreateDatasource("FM")

            Dim evtWorkflowContext As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            Try
                ' The order matters. The export reads only rows whose EXPORT_DAT is still null, so
                ' stamping dates before exporting would leave nothing to send.
                ds.BeginTransaction()

                ' The workflow parameter goes to the procedure as @maengel, and the event sender
                ' id goes as @cruid.
                ImportDataIntoAPITable(ds, CStr(WorkflowHelper.GetParamFromWorkflow(evtWorkflowContext)), CInt(evtWorkflowContext.EventSenderId))

                ExportAPIDataToSAP(ds)

                UpdateExportDate(ds)

                ds.CommitTransaction()
            Catch ex As Exception
                ' Rolls back only the database writes made through ds. Service calls that have
                ' already completed are not undone.
                ds.RollbackTransaction()

                ' With no workflow context the exception is swallowed here and nothing reports it.
                If evtWorkflowContext IsNot Nothing Then
                    TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, ex, evtWorkflowContext.EventId, evtWorkflowContext.Bereich, evtWorkflowContext.SubBereich)
                End If
            End Try
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub ImportDataIntoAPITable(ds As TORTERIODataSource, param As String, cruid As Integer)
        ' Fills the staging tables that ExportAPIDataToSAP reads.
        ds.ExcecuteProcedureQuerySetTimeOut("[di].[spAPI_Export_PinRundgang]", 99999, {ds.GetNewParameter("@maengel", param), ds.GetNewParameter("@cruid", cruid)})

    End Sub

    Private Sub UpdateExportDate(ds As TORTERIODataSource)
        ' Stamps every row that is still unstamped. After a successful export this includes the
        ' rows just sent.
        ds.ExcecuteNonQuery("update di.API_Export_PinRundgang set export_dat = GETDATE() where export_dat is null")
        ds.ExcecuteNonQuery("update di.API_Export_Pins set export_dat = GETDATE() where export_dat is null")
    End Sub

    ''' <summary>
    ''' Maps a position UID to a pair of order ID and defect UID. Null UIDs become Guid.Empty.
    ''' Dictionary.Add throws on a repeated position, including two rows with a null position, and
    ''' that aborts the whole run.
    ''' </summary>
    Private Function GetPosAuftragMangelDictionary(ds As TORTERIODataSource) As Dictionary(Of Guid, Tuple(Of Integer, Guid))
        Dim result As New Dictionary(Of Guid, Tuple(Of Integer, Guid))
        Dim Sql As String = "select position_POS_UID, mangel_MANGEL_UID, auftrag_ID from qrr_ATV_Baumangel"
        Dim dt As DataTable = ds.RunQuery(Sql)
        For Each r In dt.Rows
            Dim mangelid As Guid = If(IsDBNull(r("mangel_MANGEL_UID")), Guid.Empty, CType(r("mangel_MANGEL_UID"), Guid))
            Dim auftragid As Integer = r("auftrag_ID")
            Dim posid As Guid = If(IsDBNull(r("position_POS_UID")), Guid.Empty, CType(r("position_POS_UID"), Guid))
            Dim st As New Tuple(Of Integer, Guid)(auftragid, mangelid)
            result.Add(posid, st)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Makes one service call per unexported round, carrying all of that round's pins.
    ''' </summary>
    Private Sub ExportAPIDataToSAP(ds As TORTERIODataSource)
        Dim sql As String = ""
        sql &= "Select rg.ID," & vbCrLf
        sql &= "rg.RG_NAME RG_TEXT," & vbCrLf
        sql &= "SUBSTRING(ixuser.[user],charindex('\',ixuser.[user])+1,200) as ADUser" & vbCrLf
        sql &= ",rg.RG_TPLNR" & vbCrLf
        sql &= "from di.API_Export_PinRundgang rg" & vbCrLf
        sql &= "inner join ixUser ixuser On rg.RG_CRUID = ixuser.Id" & vbCrLf
        sql &= "where rg.EXPORT_DAT is null" & vbCrLf

        Dim dt As DataTable = ds.RunQuery(sql)
        Dim sqlpins As String = ""
        sqlpins &= "Select " & vbCrLf
        sqlpins &= "m.MANGEL_UID," & vbCrLf
        ' In T-SQL, SUBSTRING with start 0 and length 34 returns the first 33 characters. The code
        ' below shortens the text further.
        sqlpins &= "SUBSTRING(m.MANGEL_TEXT,0,34) MANGEL_TEXT,qrr.auftrag_auftragsnummer atvnr," & vbCrLf
        sqlpins &= "replace((Select [value] from dbo.WebConfig where [name]='RKVView_URL') + '/PlanView?project='  + lower(pin.PROJECT_ID) + '&selectId=' + lower(pin.POS_UID),'//','/') DeepLink" & vbCrLf
        sqlpins &= "from di.API_Export_Pins pin " & vbCrLf
        sqlpins &= "inner join T_FM_BAUDOKU_MANGEL m on pin.MANGEL_UID = m.MANGEL_UID" & vbCrLf
        ' The left join keeps pins that have no order, and their atvnr is empty.
        sqlpins &= " left join qrr_ATV_Baumangel qrr on qrr.mangel_mangel_uid = pin.mangel_uid " & vbCrLf
        sqlpins &= "where pin.RG_ID = @rgid" & vbCrLf

        Dim zmangelservice As New TORTERIO.PM.BasicActivities.GALROFEN.SAP.TEST.ZPM_RKV_WS()
        zmangelservice.Url = WebServiceUrl
        zmangelservice.Credentials = New System.Net.NetworkCredential(WebServiceUser, WebServicePwd)

        ' Loaded once and reused to match every returned pin back to its order.
        Dim posauftragmangelDictionary As Dictionary(Of Guid, Tuple(Of Integer, Guid)) = GetPosAuftragMangelDictionary(ds)

        For Each r As DataRow In dt.Rows
            Dim pinresult As New GALROFEN.SAP.TEST.ZpmRkvWsPinsCreate
            Dim rgresult As New GALROFEN.SAP.TEST.ZpmRkvWsRundgang
            rgresult.Rgid = r("ID").ToString
            rgresult.Rgtext = r("RG_TEXT").ToString
            rgresult.Tplnr = r("RG_TPLNR").ToString
            rgresult.Aduser = r("ADUser").ToString
            rgresult.Rgltext = ""

            pinresult.IsRundgang = rgresult
            ' Loads only this round's pins, using the round's ID as a parameter.
            Dim dtPins As DataTable = ds.RunQuery(sqlpins, {ds.GetNewParameter("@rgid", r("ID"))})
            Dim listPins As New List(Of GALROFEN.SAP.TEST.ZpmRkvWsPin)
            For Each rpins As DataRow In dtPins.Rows
                Dim ipsi As New GALROFEN.SAP.TEST.ZpmRkvWsPin()
                ipsi.Pinid = rpins("MANGEL_UID").ToString
                ipsi.Pin = rpins("atvnr").ToString
                ' Limits the pin text to 28 characters. Math.Min keeps Substring from failing on
                ' shorter text.
                ipsi.Pintext = rpins("MANGEL_TEXT").ToString.Substring(0, Math.Min(28, rpins("MANGEL_TEXT").ToString.Length))
                ipsi.Deeplink = rpins("DeepLink").ToString
                listPins.Add(ipsi)
            Next
            pinresult.ItPins = listPins.ToArray


            ' A synchronous call. A fault here reaches the catch in Execute and rolls back
            ' everything.
            Dim response As GALROFEN.SAP.TEST.ZpmRkvWsPinsCreateResponse = zmangelservice.ZpmRkvWsPinsCreate(pinresult)

            If response IsNot Nothing Then
                ' An empty EtReturn counts as success, and each pin gets a success comment. If
                ' EtReturn were Nothing, reading Length would throw.
                If response.EtReturn.Length = 0 Then
                    For Each l In listPins
                        CreateErrorComment(ds, rgresult.Rgtext, "Erfolgreich", l.Pinid)
                    Next
                End If
                ' Each return message is stored and also commented onto every pin of the round.
                ' With 2 messages and 3 pins, that makes 6 comments.
                For Each err As GALROFEN.SAP.TEST.Bapiret2 In response.EtReturn
                    Dim ins As New TORTERIO.BLL.InsertUpateManager(ds, "di.API_Response_EtReturn")
                    ins.AddDataParameter("RG_ID", r("ID"))
                    ins.AddDataParameter("Type", err.Type)
                    ins.AddDataParameter("Id", err.Id)
                    ins.AddDataParameter("Message", err.Message)
                    ins.AddDataParameter("LogNo", err.LogNo)
                    ins.AddDataParameter("LogMsgNo", err.LogMsgNo)
                    ins.AddDataParameter("MsgV1", err.MessageV1)
                    ins.AddDataParameter("MsgV2", err.MessageV2)
                    ins.AddDataParameter("MsgV3", err.MessageV3)
                    ins.AddDataParameter("MsgV4", err.MessageV4)
                    ins.AddDataParameter("Row", err.Row)
                    ins.AddDataParameter("Field", err.Field)

                    ins.PerformInsert()

                    For Each l In listPins
                        CreateErrorComment(ds, rgresult.Rgtext, err.Message, l.Pinid)
                    Next
                Next
                ' Each per-pin result is stored against the round, then matched back to an order
                ' through its deep link.
                For Each itpin In response.EtZpmRkvIf01
                    Dim ins As New TORTERIO.BLL.InsertUpateManager(ds, "di.API_Response_EtZpmRkvIf01")
                    ins.AddDataParameter("RG_ID", r("ID"))
                    ins.AddDataParameter("Mandt", itpin.Mandt)
                    ins.AddDataParameter("Pin", itpin.Pin)
                    ins.AddDataParameter("Rgtext", itpin.Rgtext)
                    ins.AddDataParameter("Rgltext", itpin.Rgltext)
                    ins.AddDataParameter("Tplnr", itpin.Tplnr)
                    ins.AddDataParameter("Pintext", itpin.Pintext)
                    ins.AddDataParameter("Deeplink", itpin.Deeplink)
                    ins.AddDataParameter("Aduser", itpin.Aduser)
                    ins.AddDataParameter("Created", itpin.Created)
                    ins.AddDataParameter("Changed", itpin.Changed)
                    ins.AddDataParameter("Qmnum", itpin.Qmnum)
                    ins.AddDataParameter("Manum", itpin.Manum)
                    ins.AddDataParameter("Pinstat", itpin.Pinstat)
                    ins.AddDataParameter("Errtext", itpin.Errtext)

                    ins.PerformInsert()

                    ' Restores the scheme that the '//' replacement in the pin query collapsed.
                    Dim uri As New Uri(itpin.Deeplink.Replace("https:/", "https://"))
                    ' Guid.Parse throws if selectId is missing or is not a GUID, and that aborts
                    ' the run.
                    Dim selectid As Guid = Guid.Parse(HttpUtility.ParseQueryString(uri.Query).Get("selectId"))

                    ' The selectId in the deep link is the pin's POS_UID, so it keys this map. An
                    ' unknown position has no order to update.
                    Dim item As Tuple(Of Integer, Guid) = Nothing
                    If posauftragmangelDictionary.TryGetValue(selectid, item) Then

                    ' The comment goes onto the defect UID taken from the map, which is Guid.Empty
                    ' when the defect was null, rather than onto the pin id.
                    CreateErrorComment(ds, itpin.Rgtext, itpin.Errtext, item.Item2.ToString)
                    UpdateAuftragWithSAPNummer(ds, item.Item1, itpin.Qmnum)
                    End If



                Next
            Else
                ' A missing response fails the whole run, including the rounds already sent in
                ' this pass.
                Throw New Exception("No Response")
            End If


        Next
    End Sub

    ''' <summary>
    ''' Writes the number returned by the service into nummerintern of the order row that has the
    ''' given id.
    ''' </summary>
    Private Sub UpdateAuftragWithSAPNummer(ds As TORTERIODataSource, auftrag As Integer, SAPID As String)
        Dim ipm As New TORTERIO.BLL.InsertUpateManager(ds, "atv_auftrag")
        ipm.AddCHParameters()
        ipm.AddDataParameter("nummerintern", SAPID)
        ipm.AddWhereParameter("id", auftrag)

        ipm.PerformUpdate()
    End Sub

    Private Sub CreateErrorComment(ds As TORTERIO.XMLStructure.TORTERIODataSource, rundgang As String, errormessage As String, mangel As String)

        ' An empty or null message is reported as "Erfolgreich". For example, round 'R1' with no
        ' message yields "Rundgang 'R1' gesendet. Nachricht: 'Erfolgreich'".
        Dim inf As String = $"Rundgang '{rundgang}' gesendet. Nachricht: '{If(String.IsNullOrEmpty(errormessage), "Erfolgreich", errormessage)}'"

        ' The comment is keyed to the defect UID string passed in as mangel.
        Dim comment As New TORTERIO.BLL.Documents.Comment With {
            .AssignKey = mangel,
            .AssignType = TORTERIO.BLL.Documents.DocumentAssignType.None,
            .DatePosted = Now(),
            .Message = inf,
            .UserID = 2
        }
        TORTERIO.BLL.Documents.Comments.SaveComment(ds, comment)
    End Sub



End Class
