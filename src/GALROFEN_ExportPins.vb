' Runs as a workflow activity that sends pending Rundgang rows and their pins to an SAP web
' service and records what comes back. Execute opens a transaction on the "FM" data source and
' runs a stored procedure with the workflow parameter. ExportAPIDataToSAP then sends one request
' per unexported Rundgang, stores each response table, comments on the Mangel rows and writes
' returned SAP numbers onto orders. UpdateExportDate stamps the pending rows before commit. Any
' exception rolls the database work back and is reported as an error event.
Imports log4net
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' The three connection settings are dependency properties, so their values live in the activity's
''' property store, each with an empty-string default.
''' </summary>
<Serializable()> _
Public Class GALROFEN_ExportPins
    Inherits Activity


    ''' <summary>
    ''' Read only in ExportAPIDataToSAP, where it becomes the SAP client's endpoint URL for every
    ''' request of a run.
    ''' </summary>
    Public Shared WebServiceUrlProperty As DependencyProperty = DependencyProperty.Register("WebServiceUrl", GetType(System.String), GetType(GALROFEN_ExportPins), New PropertyMetadata(""))
    Public Property WebServiceUrl() As String
        Get
            Return CType(GetValue(GALROFEN_ExportPins.WebServiceUrlProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(GALROFEN_ExportPins.WebServiceUrlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Combined with WebServicePwd into one NetworkCredential that is attached to the SAP client
    ''' for all requests of a run.
    ''' </summary>
    Public Shared WebServiceUserProperty As DependencyProperty = DependencyProperty.Register("WebServiceUser", GetType(System.String), GetType(GALROFEN_ExportPins), New PropertyMetadata(""))
    Public Property WebServiceUser() As String
        Get
            Return CType(GetValue(GALROFEN_ExportPins.WebServiceUserProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(GALROFEN_ExportPins.WebServiceUserProperty, value)
        End Set
    End Property

    Public Shared WebServicePwdProperty As DependencyProperty = DependencyProperty.Register("WebServicePwd", GetType(System.String), GetType(GALROFEN_ExportPins), New PropertyMetadata(""))
    Public Property WebServicePwd() As String
        Get
            Return CType(GetValue(GALROFEN_ExportPins.WebServicePwdProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(GALROFEN_ExportPins.WebServicePwdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The order of steps is fixed: the procedure runs before the export reads pending rows, and
    ''' export dates are set only after every request has been answered, all in one transaction.
    ''' Closed is returned in every case, also when the configuration service is missing (then
    ''' nothing runs) or an error was caught.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim logger As ILog = LogManager.GetLogger(GetType(Wartung))
        If Not cs Is Nothing Then
            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            Dim baseWF As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Try
                ds.BeginTransaction()
                ' The workflow parameter is converted with CStr and reaches the procedure as
                ' @maengel; the workflow's EventSenderId goes in as @cruid.
                ImportDataIntoAPITable(ds, CStr(WorkflowHelper.GetParamFromWorkflow(baseWF)), baseWF.EventSenderId)
                ExportAPIDataToSAP(ds)
                UpdateExportDate(ds)
                ds.CommitTransaction()
            Catch ex As Exception
                ' Rolling back undoes the database work done through ds, so pending rows keep a
                ' null export_dat and are read again on the next run; requests SAP has already
                ' received are not undone.
                ds.RollbackTransaction()

                ' An error event is raised only when the workflow could be read from the context.
                If Not baseWF Is Nothing Then
                    PMClient.CreateErrorEvent(ds, ex, baseWF.EventId, baseWF.Bereich, baseWF.SubBereich)
                End If
            End Try

        End If
        Return ActivityExecutionStatus.Closed
    End Function
    ''' <summary>
    ''' Runs in the caller's open transaction with a large timeout value passed to the data source.
    ''' </summary>
    Private Sub ImportDataIntoAPITable(ByVal ds As TORTERIODataSource, ByVal param As String, ByVal cruid As Integer)
        Dim sql As String = "[di].[spAPI_Export_PinRundgang]"
        Dim paramList As New List(Of System.Data.Common.DbParameter)
        paramList.Add(ds.GetNewParameter("@maengel", param))
        paramList.Add(ds.GetNewParameter("@cruid", cruid))
        ds.ExcecuteProcedureQuerySetTimeOut(sql, 99999, paramList.ToArray)
    End Sub

    Private Sub UpdateExportDate(ByVal ds As TORTERIODataSource)
        ' Stamps every row whose export_dat is null, the same condition the Rundgang query filters
        ' on, so after commit these rows are no longer picked up.
        ds.ExcecuteNonQuery("update di.API_Export_PinRundgang set export_dat = GETDATE() where export_dat is null")
        ds.ExcecuteNonQuery("update di.API_Export_Pins set export_dat = GETDATE() where export_dat is null")
    End Sub

    ''' <summary>
    ''' Builds a lookup from position UID to (order ID, Mangel UID) over the whole view, loaded once
    ''' per run. Add throws on a repeated position UID and the casts throw on a NULL column; either
    ''' rolls back the run.
    ''' </summary>
    Private Function GetPosAuftragMangelDictionary(ds As TORTERIODataSource) As Dictionary(Of Guid, Tuple(Of Integer, Guid))
        Dim ret As New Dictionary(Of Guid, Tuple(Of Integer, Guid))
        Dim sql As String = "select position_POS_UID, mangel_MANGEL_UID, auftrag_ID from qrr_ATV_Baumangel"
        Dim dt As DataTable = ds.RunQuery(sql)
        For Each r In dt.Rows
            Dim mangelid As Guid = CType(r("mangel_MANGEL_UID"), Guid)
            Dim auftrag As Integer = CInt(r("auftrag_ID"))
            Dim posid As Guid = CType(r("position_POS_UID"), Guid)
            Dim t As New Tuple(Of Integer, Guid)(auftrag, mangelid)
            ret.Add(posid, t)

        Next

        Return ret

    End Function

    Private Sub ExportAPIDataToSAP(ByVal ds As TORTERIODataSource)

        ' Read First all Rundgänge
        Dim sqlRundgaenge As String = ""
        sqlRundgaenge &= "Select rg.ID," & vbNewLine
        sqlRundgaenge &= "rg.RG_NAME RG_TEXT," & vbNewLine
        ' Keeps the part after the first backslash: for 'ABC\xyz' CHARINDEX returns 4, so
        ' SUBSTRING starts at 5 and yields 'xyz'; with no backslash CHARINDEX is 0 and the whole
        ' name is kept.
        sqlRundgaenge &= "SUBSTRING(ixuser.[user],charindex('\',ixuser.[user])+1,200) as ADUser" & vbNewLine
        sqlRundgaenge &= ",rg.RG_TPLNR" & vbNewLine
        sqlRundgaenge &= "from di.API_Export_PinRundgang rg" & vbNewLine
        sqlRundgaenge &= "inner join ixUser ixuser On rg.RG_CRUID = ixuser.Id" & vbNewLine
        sqlRundgaenge &= "where rg.EXPORT_DAT is null" & vbNewLine
        Dim dtRundgaenge As DataTable = ds.RunQuery(sqlRundgaenge)

        Dim sqlPins As String = ""
        sqlPins &= "Select " & vbNewLine
        sqlPins &= "m.MANGEL_UID," & vbNewLine
        ' SUBSTRING from position 0 with length 34 yields at most 33 characters, which the pin
        ' loop cuts further to 28.
        sqlPins &= "SUBSTRING(m.MANGEL_TEXT,0,34) MANGEL_TEXT,qrr.auftrag_auftragsnummer atvnr," & vbNewLine
        sqlPins &= "replace((Select [value] from dbo.WebConfig where [name]='RKVView_URL') + '/PlanView?project='  + lower(pin.PROJECT_ID) + '&selectId=' + lower(pin.POS_UID),'//','/') DeepLink" & vbNewLine
        sqlPins &= "from di.API_Export_Pins pin " & vbNewLine
        sqlPins &= "inner join T_FM_BAUDOKU_MANGEL m on pin.MANGEL_UID = m.MANGEL_UID" & vbNewLine
        ' Left join, so atvnr is NULL when no order exists; it is then sent as an empty
        ' string.
        sqlPins &= " left join qrr_ATV_Baumangel qrr on qrr.mangel_mangel_uid = pin.mangel_uid " & vbNewLine
        ' The query text is built once; @rgid is bound to each Rundgang ID inside the loop.
        sqlPins &= "where pin.RG_ID = @rgid" & vbNewLine


        ' Create new SAP Webservice Client
        Dim wssap As New GALROFEN.SAP.ZPM_RKV_WS()
        wssap.Url = Me.WebServiceUrl
        wssap.Credentials = New System.Net.NetworkCredential(Me.WebServiceUser, Me.WebServicePwd)
        ' Loaded once before the loop and reused for every Rundgang's response.
        Dim mangelDictionary As Dictionary(Of Guid, Tuple(Of Integer, Guid)) = GetPosAuftragMangelDictionary(ds)

        ' Process all Rundgänge
        For Each r As Data.DataRow In dtRundgaenge.Rows

            ' Create new Request
            Dim request As New GALROFEN.SAP.ZpmRkvWsPinsCreate()

            ' Add Rundgang to request
            Dim rundgang As New GALROFEN.SAP.ZpmRkvWsRundgang()
            ' Values go through ToString, so a NULL column becomes an empty string rather than an
            ' error.
            rundgang.Rgid = r("ID").ToString
            rundgang.Rgtext = r("RG_TEXT").ToString
            rundgang.Tplnr = r("RG_TPLNR").ToString
            rundgang.Aduser = r("ADUser").ToString
            rundgang.Rgltext = ""
            request.IsRundgang = rundgang

            ' Read Pins of this rundgang
            Dim dtPins As DataTable = ds.RunQuery(sqlPins, New Data.Common.DbParameter() {
                                                                    ds.GetNewParameter("@rgid", r("ID"))
                                                                })
            Dim pins As New List(Of GALROFEN.SAP.ZpmRkvWsPin)

            ' Add all pins to the request
            For Each rPin As Data.DataRow In dtPins.Rows
                Dim pin As New GALROFEN.SAP.ZpmRkvWsPin()
                pin.Pinid = rPin("MANGEL_UID").ToString
                pin.Pin = rPin("atvnr").ToString
                ' Math.Min keeps Substring in range for short texts: a 10-character text stays 10,
                ' a 33-character one is cut to 28.
                pin.Pintext = rPin("MANGEL_TEXT").ToString.Substring(0, Math.Min(28, rPin("MANGEL_TEXT").ToString.Length))
                pin.Deeplink = rPin("DeepLink").ToString
                pins.Add(pin)
            Next

            request.ItPins = pins.ToArray()

            ' Execute Webservicecall and receive response
            Dim response As GALROFEN.SAP.ZpmRkvWsPinsCreateResponse = wssap.ZpmRkvWsPinsCreate(request)

            ' Process Resonse
            If Not response Is Nothing Then

                ' An empty EtReturn table counts as success, and every pin of the Rundgang gets an
                ' 'Erfolgreich' comment.
                If response.EtReturn.Length = 0 Then
                    ' No Error
                    For Each p In pins
                        CreateErrorComment(ds, rundgang.Rgtext, "Erfolgreich", p.Pinid)
                    Next
                End If
                ' Write EtReturn to Database
                For Each EtReturn In response.EtReturn


                    ' Each return message is stored with the Rundgang ID and copied as a comment
                    ' onto every pin of that Rundgang, so 2 messages and 3 pins give 6 comments.
                    Dim im As TORTERIO.BLL.InsertUpateManager = New TORTERIO.BLL.InsertUpateManager(ds, "di.API_Response_EtReturn")
                    im.AddDataParameter("RG_ID", r("ID"))
                    im.AddDataParameter("Type", EtReturn.Type)
                    im.AddDataParameter("Id", EtReturn.Id)
                    im.AddDataParameter("Message", EtReturn.Message)
                    im.AddDataParameter("LogNo", EtReturn.LogNo)
                    im.AddDataParameter("LogMsgNo", EtReturn.LogMsgNo)
                    im.AddDataParameter("MsgV1", EtReturn.MessageV1)
                    im.AddDataParameter("MsgV2", EtReturn.MessageV2)
                    im.AddDataParameter("MsgV3", EtReturn.MessageV3)
                    im.AddDataParameter("MsgV4", EtReturn.MessageV4)
                    im.AddDataParameter("Row", EtReturn.Row)
                    im.AddDataParameter("Field", EtReturn.Field)
                    im.PerformInsert()

                    For Each p In pins
                        CreateErrorComment(ds, rundgang.Rgtext, EtReturn.Message, p.Pinid)
                    Next

                Next

                ' Write EtPin to Databse
                For Each EtPin In response.EtZpmRkvIf01

                    ' One row per pin returned by SAP, stored with the Rundgang ID it was sent
                    ' under.
                    Dim im As TORTERIO.BLL.InsertUpateManager = New TORTERIO.BLL.InsertUpateManager(ds, "di.API_Response_EtZpmRkvIf01")
                    im.AddDataParameter("RG_ID", r("ID"))
                    im.AddDataParameter("Mandt", EtPin.Mandt)
                    im.AddDataParameter("Pin", EtPin.Pin)
                    im.AddDataParameter("Rgtext", EtPin.Rgtext)
                    im.AddDataParameter("Rgltext", EtPin.Rgltext)
                    im.AddDataParameter("Tplnr", EtPin.Tplnr)
                    im.AddDataParameter("Pintext", EtPin.Pintext)
                    im.AddDataParameter("Deeplink", EtPin.Deeplink)
                    im.AddDataParameter("Aduser", EtPin.Aduser)
                    im.AddDataParameter("Created", EtPin.Created)
                    im.AddDataParameter("Changed", EtPin.Changed)
                    im.AddDataParameter("Qmnum", EtPin.Qmnum)
                    im.AddDataParameter("Manum", EtPin.Manum)
                    im.AddDataParameter("Pinstat", EtPin.Pinstat)
                    im.AddDataParameter("Errtext", EtPin.Errtext)
                    im.PerformInsert()

                    ' Parse MangelId from Deeplink
                    Dim uri As Uri = New Uri(EtPin.Deeplink.Replace("https:/", "https://"))
                    ' The value read here is the position UID, which is the key of the dictionary;
                    ' a pin without an order has no entry there and no order to update.
                    Dim mangelId As Guid = Guid.Parse(System.Web.HttpUtility.ParseQueryString(uri.Query).Get("selectId"))
                    Dim auftrag As Tuple(Of Integer, Guid) = Nothing
                    If mangelDictionary.TryGetValue(mangelId, auftrag) Then

                    ' The comment goes onto the Mangel UID from the dictionary; an empty Errtext
                    ' is turned into 'Erfolgreich' by CreateErrorComment. The order then receives
                    ' Qmnum.
                    CreateErrorComment(ds, EtPin.Rgtext, EtPin.Errtext, auftrag.Item2.ToString())
                    UpdateAuftragWithSAPNummer(ds, auftrag.Item1, EtPin.Qmnum)
                    End If

                Next


            Else
                ' Error: no Response
                Throw New Exception("No Response")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Sets nummerintern on the atv_auftrag row whose id matches, with AddCHParameters added before
    ''' the data value.
    ''' </summary>
    Private Sub UpdateAuftragWithSAPNummer(ds As TORTERIODataSource, auftrag As Integer, SAPID As String)
        Dim im As TORTERIO.BLL.InsertUpateManager = New TORTERIO.BLL.InsertUpateManager(ds, "atv_auftrag")
        im.AddCHParameters()
        im.AddDataParameter("nummerintern", SAPID)
        im.AddWhereParameter("id", auftrag)
        im.PerformUpdate()
    End Sub

    Private Sub CreateErrorComment(ds As TORTERIODataSource, rundgang As String, errormessage As String, mangel As String)
        ' A null or empty message reads as success: Rundgang 'R1' with an empty Errtext gives
        ' "Rundgang 'R1' gesendet. Nachricht: 'Erfolgreich'".
        Dim message As String = String.Format("Rundgang '{0}' gesendet. Nachricht: '{1}'", rundgang, If(String.IsNullOrEmpty(errormessage), "Erfolgreich", errormessage))

        ' The comment is attached to the given key as a Dokument assignment, stamped with local
        ' time and saved under the fixed user ID 2.
        Dim c As New TORTERIO.BLL.Documents.Comment With {
            .AssignKey = mangel,
            .AssignType = BLL.Documents.DocumentAssignType.Dokument,
            .DatePosted = DateAndTime.Now,
            .Message = message,
            .UserID = 2
        }
        TORTERIO.BLL.Documents.Comments.SaveComment(ds, c)

    End Sub
End Class
