' Exports unprocessed physical-inventory headers and their items from the FM data source to a SOAP
' endpoint, as a workflow activity. Execute resolves the data source and calls Work. Work loads
' every header whose API_processed is null, together with its items, and sends each header with
' its items in requests of at most 300 items. CreateXML wraps each batch in a SOAP envelope. The
' batch is optionally written to RequestLogFolder, posted with Basic authentication by Send, and
' recorded under a new batch Guid by SetElementsProcessed. A header is marked processed only after
' all its batches have gone through, so an exception leaves it to be picked up on the next run.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports TORTERIO.XMLStructure
Imports PMDataObjects.TagsForMSR
Imports PMRuntime.ClientInterface
Imports PMDataObjects
Imports TORTERIO.PM.BasicActivities.FM.TagsForFM
''' <summary>
'''  exportiert die Daten zur Inventur
''' </summary>
<Serializable()>
Public Class ExportInventar
    Inherits Activity
#Region "Log4Net Objects..."
    'Einsprungsort um einen protokollierenden Ausgang zu erzwingen
    'so muss in jeder hierarchie der Namespace mit Punkt getrennt 
    'als begriff verwendet werden. Der Alias steht davor
    'später kann mann im Log z.b für "PM.Backend" einstellen und erhält
    'alle Loggings aus dem Backend
    <NonSerialized()> Friend Log As log4net.ILog
#End Region
#Region "Member Variables"
    Private m_ExecutionContext As ActivityExecutionContext
    <NonSerialized()> Private m_Param As Boolean
    <NonSerialized()> Private m_TagData As Collections.Specialized.NameValueCollection = Nothing ' -> Must be initiated with correct values
#End Region
    ''' <summary>
    ''' Each of the five settings is a workflow dependency property whose default is the empty
    ''' string. An empty EndPoint, Proxy or RequestLogFolder switches off the matching step in Work
    ''' and ProcessData.
    ''' </summary>
    Public Shared EndPointProperty As DependencyProperty = DependencyProperty.Register("EndPoint", GetType(String), GetType(ExportInventar), New PropertyMetadata(""))
    Public Shared UsernameProperty As DependencyProperty = DependencyProperty.Register("Username", GetType(String), GetType(ExportInventar), New PropertyMetadata(""))
    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(ExportInventar), New PropertyMetadata(""))
    Public Shared ProxyProperty As DependencyProperty = DependencyProperty.Register("Proxy", GetType(String), GetType(ExportInventar), New PropertyMetadata(""))
    Public Shared RequestLogFolderProperty As DependencyProperty = DependencyProperty.Register("RequestLogFolder", GetType(String), GetType(ExportInventar), New PropertyMetadata(""))
    Public Property EndPoint As String
        Get
            Return CStr(MyBase.GetValue(EndPointProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(EndPointProperty, value)
        End Set
    End Property
    Public Property Username As String
        Get
            Return CStr(MyBase.GetValue(UsernameProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(UsernameProperty, value)
        End Set
    End Property
    Public Property Password As String
        Get
            Return CStr(MyBase.GetValue(PasswordProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(PasswordProperty, value)
        End Set
    End Property
    Public Property Proxy As String
        Get
            Return CStr(MyBase.GetValue(ProxyProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(ProxyProperty, value)
        End Set
    End Property
    Public Property RequestLogFolder As String
        Get
            Return CStr(MyBase.GetValue(RequestLogFolderProperty))
        End Get
        Set(value As String)
            MyBase.SetValue(RequestLogFolderProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Set by Execute from the configuration service. Every query and update in this class goes
    ''' through it, so Work needs Execute to have assigned it first.
    ''' </summary>
    Public Property ds As TORTERIODataSource

    ''' <summary>
    ''' The activity always reports Closed. Without a DefaultConfigurationService nothing is
    ''' exported, and any exception from Work is only logged, so the workflow continues either way.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim res As ActivityExecutionStatus
        m_ExecutionContext = executionContext
        Dim con As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If con IsNot Nothing Then
            ds = con.GetOrCreateDatasource("FM")
            ' The logger is created only here, so Send and the catch below depend on Execute
            ' having run first.
            Me.Log = log4net.LogManager.GetLogger(GetType(ExportInventar))
            Try
                Work()
            Catch ex As Exception
                Log.Error(ex.ToString, ex)
            End Try
        End If
        res = ActivityExecutionStatus.Closed
        Return res
    End Function
    ''' <summary>
    ''' One client is shared by all instances and runs. A non-empty Proxy replaces it with a proxied
    ''' client, and that replacement stays in place for later runs even after Proxy is cleared.
    ''' </summary>
    Private Shared client As HttpClient = New HttpClient()
    Public Sub Work()
        If Not String.IsNullOrEmpty(Proxy) Then
            Dim httpClientHandler As New HttpClientHandler With {
                .Proxy = New System.Net.WebProxy(Proxy, False),
                .UseProxy = True
            }

            ' Now Create HttpClient using handler.
            client = New HttpClient(httpClientHandler)
        End If
        Dim tbl = GetData()
        For Each dr As DataRow In tbl.Rows
            Dim HeaderData = PrepareHeaderData(dr)
            Dim elementCounter = 0
            'Auf 300 Elemente pro Request begrenzen
            Dim elementData As New Dictionary(Of Guid, Dictionary(Of String, String))
            For Each element As DataRow In dr("elements").rows
                Dim ed = PrepareElementData(element)
                ' Keys are the items' API_UID. A repeated API_UID within one batch makes Add
                ' throw, which ends Work for this header and all headers after it.
                elementData.Add(element("API_UID"), ed)
                elementCounter += 1
                ' Every 300th item flushes the batch. Example: 650 items give requests of 300, 300
                ' and 50. With exactly 600 items, or none, the call after the loop sends the
                ' header with no items.
                If elementCounter Mod 300 = 0 Then
                    ProcessData(HeaderData, elementData)
                    elementData.Clear()
                End If
            Next
            ProcessData(HeaderData, elementData)
            elementCounter = 0
            ' Reached only if every batch of this header was recorded. If a later batch throws,
            ' the items of earlier batches keep their batch link, but GetData does not filter on
            ' it, so the next run sends them again with the header.
            SetHeaderProcessed(dr("api_uid"))
        Next
    End Sub
    Private Sub ProcessData(headerData As Dictionary(Of String, String), elements As Dictionary(Of Guid, Dictionary(Of String, String)))
        Dim aXML = CreateXML(headerData, elements.Values)
        Dim res = ""
        ' Serves both as the file name prefix and as the batch id written to the request log and
        ' to the items.
        Dim requestID As Guid = Guid.NewGuid()
        If Not String.IsNullOrEmpty(RequestLogFolder) Then
            ' The Guid keeps names unique. The timestamp uses the 12-hour hh, so on its own it
            ' does not order files across noon.
            Dim filename = String.Format(System.IO.Path.Combine(RequestLogFolder, "{0}_{1}.xml"), requestID, Date.Now.ToString("yyMMddhhmmssffffff"))
            IO.File.WriteAllText(filename, aXML.ToString())
        End If
        If String.IsNullOrEmpty(EndPoint) Then
            ' With no endpoint the batch is still logged, with this message as the response, and
            ' its items are linked, so they count as handled.
            res = "Kein Endpunkt eingetragen. Wurde nicht gesendet."
        Else
            res = Send(aXML.ToString)
        End If
        SetElementsProcessed(elements.Keys, requestID, res)
    End Sub
    Private Function GetData() As DataTable
        ' Returns only headers never marked processed. SetHeaderProcessed is what removes a header
        ' from this set.
        Dim sql = "select * from di.API_out_zerf_alsavex_header where API_processed is null"
        Dim header = ds.RunQuery(sql)
        ' Each header row carries its items as a nested DataTable in this added column, which Work
        ' iterates.
        header.Columns.Add("elements", GetType(DataTable))
        For Each row As DataRow In header.Rows
            sql = "select * from di.API_out_zerf_alsavex_items where API_header_UID = @headerid"
            Dim data = ds.RunQuery(sql, New Common.DbParameter() {ds.GetNewParameter("@headerid", row("API_UID"))})
            row("elements") = data
        Next
        Return header
    End Function
    Private Function CreateXML(headerData As Dictionary(Of String, String), items As IEnumerable(Of Dictionary(Of String, String))) As XDocument
        Dim d As New XDocument
        Dim soapenved As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim Urn As XNamespace = "urn:sap-com:document:sap:rfc:functions"
        ' Declares the soapenv and urn prefixes on the envelope. The payload elements below are
        ' created without a namespace, so they serialize unprefixed.
        Dim envelope As New XElement(soapenved + "Envelope", {New XAttribute(XNamespace.Xmlns + "soapenv", soapenved), New XAttribute(XNamespace.Xmlns + "urn", Urn)})
        envelope.SetAttributeValue(XNamespace.Xmlns + "urn", Urn)
        d.Add(envelope)
        Dim header As New XElement(soapenved + "Header")
        envelope.Add(header)
        Dim body As New XElement(soapenved + "Body")
        envelope.Add(body)

        ' Header fields come first as direct children, then one Items element per item holding
        ' that item's fields. An empty items sequence yields a header-only body.
        Dim mainEl As New XElement("ZALBEVEX_ZERF_Alsavex_Header")
        For Each hKey In headerData.Keys
            mainEl.Add(New XElement(hKey, headerData(hKey)))
        Next
        For Each elementData In items
            Dim element As New XElement("ZALBEVEX_ZERF_Alsavex_Items")
            For Each key In elementData.Keys
                element.Add(New XElement(key, elementData(key)))
            Next
            mainEl.Add(element)
        Next
        body.Add(mainEl)
        Return d
    End Function
    ''' <summary>
    ''' Values are converted with ToString, so a database null becomes an empty element in the XML.
    ''' The key names become the element names.
    ''' </summary>
    Private Function PrepareHeaderData(header As DataRow) As Dictionary(Of String, String)
        Dim res = New Dictionary(Of String, String)
        res.Add("PHYSINVENTORY", header("PHYSINVENTORY").ToString)
        res.Add("FISCALYEAR", header("FISCALYEAR").ToString)
        res.Add("PERCENTAGE_VARIANCE", header("PERCENTAGE_VARIANCE").ToString)
        res.Add("COUNT_DATE", header("COUNT_DATE").ToString)
        Return res
    End Function
    ''' <summary>
    ''' Keys must match the column names of the items table and are used verbatim as XML element
    ''' names. A missing column makes the indexer throw.
    ''' </summary>
    Private Function PrepareElementData(element As DataRow) As Dictionary(Of String, String)
        Dim result = New Dictionary(Of String, String)
        result.Add("ITEM", element("ITEM").ToString)
        result.Add("MATERIAL", element("MATERIAL").ToString)
        result.Add("ENTRY_QNT", element("ENTRY_QNT").ToString)
        result.Add("ENTRY_UOM", element("ENTRY_UOM").ToString)
        result.Add("SALES_VAL", element("SALES_VAL").ToString)
        result.Add("ZERO_COUNT", element("ZERO_COUNT").ToString)
        Return result
    End Function
    Private Function Send(data As String) As String
        Dim res = ""
        If String.IsNullOrEmpty(EndPoint) Then
            IO.File.WriteAllText("C:\temp\", data)
            res = "Kein Endpunkt eingetragen. Wurde nicht gesendet."
        Else
            Log.Info("Versuche " & vbNewLine & data & " zu senden")
            Dim nAuth = System.Text.Encoding.UTF8.GetBytes(Username & ":" & Password)
            ' The Basic credential is set on each request's own headers, not on the shared
            ' client. It is the Base64 of the UTF-8 bytes of "Username:Password".
            Dim content = New StringContent(data, System.Text.Encoding.UTF8, "application/xml")
            ' EndPoint is HTML-decoded, so the configured value may contain entities such as
            ' &amp; in the query string.
            Log.Info("Sende Request an " & HttpUtility.HtmlDecode(EndPoint))
            Try
                Dim request = New HttpRequestMessage(HttpMethod.Post, HttpUtility.HtmlDecode(EndPoint))
                request.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(nAuth))
                request.Content = content
                ' Blocks on the async calls. SendAsync does not throw on an HTTP error status, so
                ' an error response body is returned and stored like any other response.
                Dim response = client.SendAsync(request).Result
                Log.Info("Gesendet. Lese Response")
                Dim result = response.Content.ReadAsStringAsync().Result
                Log.Info("Response: " & vbNewLine & result)
                res = result
            Catch ex As Exception
                Log.Error("Fehler beim Senden: " & vbNewLine & ex.ToString)
                ' A failed send is thrown on, so its items and header stay unprocessed and are
                ' sent again on the next run.
                Throw
            End Try

        End If
        Return res
    End Function
    Private Sub SetElementsProcessed(elementIDs As IEnumerable(Of Guid), batchid As Guid, res As String)
        ' The log row and the item links are written in one transaction, so either both are stored
        ' or neither is.
        ds.BeginTransaction()
        Try
            Dim ums As New TORTERIO.BLL.InsertUpateManager(ds, "di.API_out_batch_request_log")
            ums.AddDataParameter("API_batch_request_UID", batchid)
            ums.AddDataParameter("API_response", res)
            ums.AddDataParameter("API_processed", Now)
            ums.PerformInsert()
            ' With no items only the log row is written, which is the case for a header-only
            ' batch.
            If elementIDs.Any() Then
                ' Each item Guid is formatted into the IN list as a quoted string, while the batch
                ' id is passed as a parameter.
                Dim sql = String.Format("update di.API_out_zerf_alsavex_items set api_batch_request_uid = @batchid where api_uid in ({0})", String.Join(",", elementIDs.Select(Function(str) String.Format("'{0}'", str))))
                ds.RunQuery(sql, {ds.GetNewParameter("batchid", batchid)})
            End If
        Catch ex As Exception
            ds.RollbackTransaction()
            Throw ex
        End Try
        ds.CommitTransaction()
    End Sub
    ''' <summary>
    ''' Runs outside any transaction, after all of the header's batches. Once it is set, GetData no
    ''' longer returns the header.
    ''' </summary>
    Private Sub SetHeaderProcessed(headerID As Guid)
        Dim ums As New TORTERIO.BLL.InsertUpateManager(ds, "di.API_out_zerf_alsavex_header")
        ums.AddDataParameter("API_processed", Now)
        ums.AddWhereParameter("API_UID", headerID)
        ums.PerformUpdate()
    End Sub
End Class
