' Workflow activity that sends pending Rundgang rows and their pins from the FM database to an SAP
' web service, then writes the results back. Execute opens one transaction and runs three steps in
' order: the staging procedure that fills di.API_Export_PinRundgang and di.API_Export_Pins,
' ExportAPIDataToSAP, and UpdateExportDate. ExportAPIDataToSAP sends one request per unexported
' round and logs the returned messages and pin list. It then adds comments to the Mangel records
' and stores each returned Qmnum on the order found through GetPosAuftragMangelDictionary. Any
' exception rolls back every database write of the run and raises an error event.
Imports System.Data.Common
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL
Imports System.Data.SqlClient
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.BasicActivities.GALROFEN.SAP

''' <summary>
''' Runs synchronously: all work happens inside Execute, and it never schedules child activities.
''' </summary>
<Serializable()>
Public Class GALROFEN_ExportPins_SAP_Anpassungen
    Inherits Activity
    ''' <summary>
    ''' Each setting is registered as a workflow dependency property with an empty-string default,
    ''' so an unset value reads as "" rather than Nothing.
    ''' </summary>
    Public Shared WebServiceUrlProperty As DependencyProperty = DependencyProperty.Register("WebServiceUrl", GetType(String), GetType(GALROFEN_ExportPins_SAP_Anpassungen), New PropertyMetadata(""))
    Public Shared WebServiceUserProperty As DependencyProperty = DependencyProperty.Register("WebServiceUser", GetType(String), GetType(GALROFEN_ExportPins_SAP_Anpassungen), New PropertyMetadata(""))
    Public Shared WebServicePwdProperty As DependencyProperty = DependencyProperty.Register("WebServicePwd", GetType(String), GetType(GALROFEN_ExportPins_SAP_Anpassungen), New PropertyMetadata(""))
    ''' <summary>
    ''' TransferType only reaches the staging procedure; what is sent to SAP is each round's own
    ''' RG_TRANSFER_TYPE column.
    ''' </summary>
    Public Shared TransferTypeProperty As DependencyProperty = DependencyProperty.Register("TransferType", GetType(String), GetType(GALROFEN_ExportPins_SAP_Anpassungen), New PropertyMetadata(""))
    Public Property WebServiceUrl() As String
        Get
            Return CStr(GetValue(WebServiceUrlProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUrlProperty, value)
        End Set
    End Property
    Public Property WebServiceUser() As String
        Get
            Return CStr(GetValue(WebServiceUserProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServiceUserProperty, value)
        End Set
    End Property
    Public Property WebServicePwd() As String
        Get
            Return CStr(GetValue(WebServicePwdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WebServicePwdProperty, value)
        End Set
    End Property
    Public Property TransferType() As String
        Get
            Return CStr(GetValue(TransferTypeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TransferTypeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Returns Closed in every case, including when no configuration service is available (nothing
    ''' runs) and when an exception was caught, so a failure shows only as a rollback and an error
    ''' event.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim ConfigService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(Wartung))
        If ConfigService Is Nothing = False Then
            Dim ds As TORTERIODataSource = ConfigService.GetOrCreateDatasource("FM")
            Dim workflow As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            Try
                ' The steps must stay in this order inside one transaction: the export reads rows
                ' whose export date is still null, and UpdateExportDate stamps them afterwards. A
                ' rollback leaves them null, so the next run sends them again.
                ds.BeginTransaction()
                ImportDataIntoAPITable(ds, CStr(WorkflowHelper.GetParamFromWorkflow(CType(workflow, System.Workflow.ComponentModel.Activity))), CInt(workflow.EventSenderId))
                ExportAPIDataToSAP(ds)
                UpdateExportDate(ds)
                ds.CommitTransaction()
            Catch ex As Exception
                ds.RollbackTransaction()
                ' The error event needs the workflow's event data, so it is skipped when no
                ' workflow was obtained; the rollback has already happened.
                If workflow Is Nothing = False Then PMClient.CreateErrorEvent(ds, ex, workflow.EventId, workflow.Bereich, workflow.SubBereich)
            End Try

        End If
        Return ActivityExecutionStatus.Closed
    End Function

    Private Sub ImportDataIntoAPITable(ByVal ds As TORTERIODataSource, ByVal param As String, ByVal cruid As Integer)
        ' Runs the staging procedure with the timeout given here, passing the workflow parameter
        ' as @maengel, the event sender id as @cruid and the TransferType property.
        ds.ExcecuteProcedureQuerySetTimeOut("[di].[spAPI_Export_PinRundgang]", 99999, ds.GetNewParameter("@maengel", param), ds.GetNewParameter("@cruid", cruid), ds.GetNewParameter("@@transferType", TransferType))

    End Sub

    Private Sub UpdateExportDate(ByVal ds As TORTERIODataSource)
        ' Stamps with server time every row that still lacks an export date, in both staging
        ' tables.
        ds.ExcecuteNonQuery("update di.API_Export_PinRundgang set export_dat = GETDATE() where export_dat is null")
        ds.ExcecuteNonQuery("update di.API_Export_Pins set export_dat = GETDATE() where export_dat is null")
    End Sub

    ''' <summary>
    ''' Maps each position UID to its (auftrag ID, Mangel UID) pair, because SAP's returned pin list
    ''' identifies a position only through its deep link.
    ''' </summary>
    Private Function GetPosAuftragMangelDictionary(ByVal ds As TORTERIODataSource) As Dictionary(Of Guid, Tuple(Of Integer, Guid))
        Dim table As New Dictionary(Of Guid, Tuple(Of Integer, Guid))()
        Dim sql As String = "select position_POS_UID, mangel_MANGEL_UID, auftrag_ID from qrr_ATV_Baumangel"
        Dim dtForRows As DataTable = ds.RunQuery(sql)
        For Each row As Object In dtForRows.Rows
            ' A DBNull in any of the three columns fails these conversions and aborts the whole
            ' run through Execute's catch.
            Dim mangelId As Guid = row("mangel_MANGEL_UID")
            Dim auftragId As Integer = row("auftrag_ID")
            Dim positionId As Guid = row("position_POS_UID")
            Dim tp As New Tuple(Of Integer, Guid)(auftragId, mangelId)
            ' Dictionary.Add throws on a repeated position UID, which likewise aborts the run.
            table.Add(positionId, tp)
        Next

        Return table
    End Function

    Private Sub ExportAPIDataToSAP(ByVal ds As TORTERIODataSource)
        Dim rundgaengeSQL As String = ""
        rundgaengeSQL += "Select rg.ID," & vbCrLf
        rundgaengeSQL += "rg.RG_NAME RG_TEXT," & vbCrLf
        ' Strips a domain prefix from the login name: for DOMAIN\jdoe, charindex gives 7, so the
        ' substring starts at 8 and yields jdoe; without a backslash, charindex gives 0 and the
        ' whole name is kept.
        rundgaengeSQL += "SUBSTRING(ixuser.[user],charindex('\',ixuser.[user])+1,200) as ADUser" & vbCrLf
        rundgaengeSQL += ",rg.RG_TPLNR" & vbCrLf
        rundgaengeSQL += ",rg.RG_TRANSFER_TYPE" & vbCrLf
        rundgaengeSQL += "from di.API_Export_PinRundgang rg" & vbCrLf
        rundgaengeSQL += "inner join ixUser ixuser On rg.RG_CRUID = ixuser.Id" & vbCrLf
        rundgaengeSQL += "where rg.EXPORT_DAT is null" & vbCrLf
        Dim rundgaengeTbl As DataTable = ds.RunQuery(rundgaengeSQL)

        Dim mangelSQL As String = ""
        mangelSQL += "Select " & vbCrLf
        mangelSQL += "m.MANGEL_UID," & vbCrLf
        'SAP can't handle it :( we will provide them with that info on last gop
        mangelSQL += "SUBSTRING(m.MANGEL_TEXT,0,34) MANGEL_TEXT,qrr.auftrag_auftragsnummer atvnr," & vbCrLf
        ' Joins the configured base URL, the lower-cased project id and the lower-cased position
        ' UID into a link. The replace of '//' also collapses the scheme's double slash, and the
        ' response handling below restores it before parsing.
        mangelSQL += "replace((Select [value] from dbo.WebConfig where [name]='RKVView_URL') + '/PlanView?project='  + lower(pin.PROJECT_ID) + '&selectId=' + lower(pin.POS_UID),'//','/') DeepLink" & vbCrLf
        mangelSQL += ",drin.VALUE_STR Dringlichkeit" & vbCrLf
        mangelSQL += "from di.API_Export_Pins pin " & vbCrLf
        mangelSQL += "inner join T_FM_BAUDOKU_MANGEL m on pin.MANGEL_UID = m.MANGEL_UID" & vbCrLf
        mangelSQL += " left join qrr_ATV_Baumangel qrr on qrr.mangel_mangel_uid = pin.mangel_uid " & vbCrLf
        ' Left join: a Dringlichkeit with no lookup row comes back as DBNull and is sent as an
        ' empty Priority.
        mangelSQL += " left join bgh.rg_lookup drin on m.DRINGLICHKEIT = drin.ID and drin.BEREICH = 'BauDokuMangel' and drin.SUBBEREICH = 'Dringlichkeiten'" & vbCrLf
        ' @rgid is bound separately for each round in the loop below.
        mangelSQL += "where pin.RG_ID = @rgid" & vbCrLf

        ' One client with one set of credentials serves every round of the run.
        Dim service As New TORTERIO.PM.BasicActivities.GALROFEN.SAP.ZPM_RKV_WS()
        service.Url = WebServiceUrl
        service.Credentials = New System.Net.NetworkCredential(WebServiceUser, WebServicePwd)


        ' Loaded once before the loop, so it reflects qrr_ATV_Baumangel as it stands when the
        ' export starts.
        Dim dict As Dictionary(Of Guid, Tuple(Of Integer, Guid)) = GetPosAuftragMangelDictionary(ds)

        ' One web service call per round; each request carries the round header and all of that
        ' round's pins.
        For Each rgOutRow As DataRow In rundgaengeTbl.Rows
            Dim wsPinsCreate As New ZpmRkvWsPinsCreate
            Dim rg As New TORTERIO.PM.BasicActivities.GALROFEN.SAP.ZpmRkvWsRundgang
            rg.Rgid = rgOutRow("ID").ToString
            rg.Rgtext = rgOutRow("RG_TEXT").ToString
            rg.Tplnr = rgOutRow("RG_TPLNR").ToString
            rg.Aduser = rgOutRow("ADUser").ToString
            rg.TRANSFER_TYPE = rgOutRow("RG_TRANSFER_TYPE").ToString
            rg.Rgltext = ""
            wsPinsCreate.IsRundgang = rg

            Dim mangelTbl As DataTable = ds.RunQuery(mangelSQL, ds.GetNewParameter("@rgid", rgOutRow("ID")))
            Dim lstWsPin As New List(Of ZpmRkvWsPin)
            For Each mangelRow As DataRow In mangelTbl.Rows
                Dim Pin As New ZpmRkvWsPin
                Pin.Pinid = mangelRow("MANGEL_UID").ToString
                ' A pin without a qrr_ATV_Baumangel row gives DBNull here, which is sent as an
                ' empty string.
                Pin.Pin = mangelRow("atvnr").ToString
                ' SUBSTRING(MANGEL_TEXT,0,34) in the query already returns at most 33 characters,
                ' because start 0 counts one position before the text; this cuts further to 28. A
                ' 50-character text becomes 33, then 28, while shorter texts pass whole.
                Pin.Pintext = mangelRow("MANGEL_TEXT").ToString.Substring(0, Math.Min(28, mangelRow("MANGEL_TEXT").ToString.Length))

                Pin.Deeplink = mangelRow("DeepLink").ToString
                Pin.Priority = mangelRow("Dringlichkeit").ToString
                lstWsPin.Add(Pin)
            Next
            wsPinsCreate.ItPins = lstWsPin.ToArray()
            ' The response carries the EtReturn messages and the EtZpmRkvIf01 pin list, and both
            ' are handled below.
            Dim response As ZpmRkvWsPinsCreateResponse = service.ZpmRkvWsPinsCreate(wsPinsCreate)
            If response Is Nothing = False Then
                'complete success
                If response.EtReturn.Length = 0 Then
                    For Each mangel In lstWsPin
                        CreateErrorComment(ds, rg.Rgtext, "Erfolgreich", mangel.Pinid)
                    Next
                End If
                'handle ET return
                For Each ret In response.EtReturn
                    'log returned values properly
                    Dim insManager As New BLL.InsertUpateManager(ds, "di.API_Response_EtReturn")
                    ' Each message is logged against the round ID and then copied as a comment
                    ' onto every pin of the round. So 2 messages and 3 pins give 6 comments.
                    insManager.AddDataParameter("RG_ID", rgOutRow("ID"))
                    insManager.AddDataParameter("Type", ret.Type)
                    insManager.AddDataParameter("Id", ret.Id)
                    insManager.AddDataParameter("Message", ret.Message)
                    insManager.AddDataParameter("LogNo", ret.LogNo)
                    insManager.AddDataParameter("LogMsgNo", ret.LogMsgNo)
                    insManager.AddDataParameter("MsgV1", ret.MessageV1)
                    insManager.AddDataParameter("MsgV2", ret.MessageV2)
                    insManager.AddDataParameter("MsgV3", ret.MessageV3)
                    insManager.AddDataParameter("MsgV4", ret.MessageV4)
                    insManager.AddDataParameter("Row", ret.Row)
                    insManager.AddDataParameter("Field", ret.Field)
                    insManager.PerformInsert()
                    'update comments
                    For Each mangel In lstWsPin
                        CreateErrorComment(ds, rg.Rgtext, ret.Message, mangel.Pinid)
                    Next
                Next
                'handle pins pin list response
                For Each pin In response.EtZpmRkvIf01
                    'log response for pin entries
                    Dim insManager As New BLL.InsertUpateManager(ds, "di.API_Response_EtZpmRkvIf01")
                    ' Each returned pin entry is logged against the round ID before it is matched
                    ' back to an order.
                    insManager.AddDataParameter("RG_ID", rgOutRow("ID"))
                    insManager.AddDataParameter("Mandt", pin.Mandt)
                    insManager.AddDataParameter("Pin", pin.Pin)
                    insManager.AddDataParameter("Rgtext", pin.Rgtext)
                    insManager.AddDataParameter("Rgltext", pin.Rgltext)
                    insManager.AddDataParameter("Tplnr", pin.Tplnr)
                    insManager.AddDataParameter("Pintext", pin.Pintext)
                    insManager.AddDataParameter("Deeplink", pin.Deeplink)
                    insManager.AddDataParameter("Aduser", pin.Aduser)
                    insManager.AddDataParameter("Created", pin.Created)
                    insManager.AddDataParameter("Changed", pin.Changed)
                    insManager.AddDataParameter("Qmnum", pin.Qmnum)
                    insManager.AddDataParameter("Manum", pin.Manum)
                    insManager.AddDataParameter("Pinstat", pin.Pinstat)
                    insManager.AddDataParameter("Errtext", pin.Errtext)
                    insManager.PerformInsert()
                    ' Puts back the double slash that the query's replace of '//' removed from the
                    ' scheme.
                    Dim uri As New Uri(pin.Deeplink.Replace("https:/", "https://"))
                    ' selectId holds the lower-cased position UID from the deep link; Guid.Parse
                    ' accepts lower case but throws when the parameter is missing, which aborts
                    ' the run.
                    Dim projectId As Guid = Guid.Parse(System.Web.HttpUtility.ParseQueryString(uri.Query).Get("selectId"))
                    ' A position without a qrr_ATV_Baumangel row has no order to update.
                    Dim tp As Tuple(Of Integer, Guid) = Nothing
                    If dict.TryGetValue(projectId, tp) Then
                    'update comments
                    CreateErrorComment(ds, pin.Rgtext, pin.Errtext, tp.Item2.ToString)
                    ' Item1 is the auftrag ID, so the returned Qmnum lands in that order's
                    ' nummerintern; the comment above goes to the Mangel UID in Item2.
                    UpdateAuftragWithSAPNummer(ds, tp.Item1, pin.Qmnum)
                    End If
                Next
            Else
                ' Throwing here abandons the remaining rounds and, through Execute's catch, rolls
                ' back the database writes made for rounds already sent in this run.
                Throw New Exception("No Response")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates only the atv_auftrag row with this id, setting nummerintern to the SAP number
    ''' alongside whatever AddCHParameters adds.
    ''' </summary>
    Private Sub UpdateAuftragWithSAPNummer(ds As TORTERIODataSource, auftrag As Integer, SAPID As String)
        Dim up As New InsertUpateManager(ds, "atv_auftrag")
        up.AddCHParameters()
        up.AddDataParameter("nummerintern", SAPID)
        up.AddWhereParameter("id", auftrag)
        up.PerformUpdate()
    End Sub

    Private Sub CreateErrorComment(ByVal ds As TORTERIODataSource, ByVal rundgang As String, ByVal errormessage As String, ByVal mangel As String)
        Dim content As String = ""
        ' An empty or Nothing message becomes "Erfolgreich", so round R1 with no message gives:
        ' Rundgang 'R1' gesendet. Nachricht: 'Erfolgreich'.
        content = String.Format("Rundgang '{0}' gesendet. Nachricht: '{1}'", rundgang, If(String.IsNullOrEmpty(errormessage), "Erfolgreich", errormessage))
        ' The comment is keyed to the Mangel UID string and stamped with local time and a fixed
        ' user ID.
        Dim cmt As New Documents.Comment() With {
            .AssignKey = mangel,
            .AssignType = Documents.DocumentAssignType.Mangel,
            .DatePosted = Now,
            .Message = content,
            .UserID = 2
        }
        Documents.Comments.SaveComment(ds, cmt)
    End Sub
End Class
