' Exports finished inventory results as SOAP requests to two configurable HTTP endpoints and
' records each reply in the database. Execute loads inventory headers through GetData, which
' attaches each header's elements, and each element's latest data values, as nested DataTables.
' For every element, CreateXML calls PrepareData, which fills the field map and also picks the
' endpoint through a ByRef argument; Send then posts the envelope with Basic authentication. The
' reply and send time are written back to the element row, and the header is stamped afterwards so
' later runs skip it. A single shared HttpClient serves every instance.
Imports System.Data.Common
Imports System.IO
Imports System.Net.Http
Imports System.Workflow.ComponentModel
Imports Begehung.Core
Imports TORTERIO.XMLStructure
Imports PMRuntime.ClientInterface
Imports RKVView.BLL.WebApiBase

<Serializable()>
Public Class ExportInventur
    Inherits Activity
    ''' <summary>
    ''' Created in Execute before any request is sent, so Send and the error handler in Execute rely
    ''' on Execute having run first.
    ''' </summary>
    <NonSerialized()>
    Friend Log As log4net.ILog
    <NonSerialized()> _
    Private m_ExecutionContext As ActivityExecutionContext
    ''' <summary>
    ''' Filled from the running workflow in Execute when one is found; otherwise it keeps its
    ''' default.
    ''' </summary>
    <NonSerialized()>
    Private m_Param As Boolean
    <NonSerialized()>
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Each registered property defaults to an empty string, so an unset value reads back as ""
    ''' rather than Nothing.
    ''' </summary>
    Public Shared LangEndpointProperty As DependencyProperty = DependencyProperty.Register("LangEndpoint", GetType(System.String), GetType(ExportInventur), New PropertyMetadata(""))
    Public Shared KurzEndpointProperty As DependencyProperty = DependencyProperty.Register("KurzEndpoint", GetType(System.String), GetType(ExportInventur), New PropertyMetadata(""))
    Public Shared UsernameProperty As DependencyProperty = DependencyProperty.Register("Username", GetType(System.String), GetType(ExportInventur), New PropertyMetadata(""))
    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(System.String), GetType(ExportInventur), New PropertyMetadata(""))
    Public Shared ProxyProperty As DependencyProperty = DependencyProperty.Register("Proxy", GetType(System.String), GetType(ExportInventur), New PropertyMetadata(""))

    Public Property LangEndpoint() As System.String
        Get
            Return CStr(MyBase.GetValue(LangEndpointProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(LangEndpointProperty, value)
        End Set
    End Property

    Public Property KurzEndpoint() As System.String
        Get
            Return CStr(MyBase.GetValue(KurzEndpointProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(KurzEndpointProperty, value)
        End Set
    End Property

    Public Property Username() As System.String
        Get
            Return CStr(MyBase.GetValue(UsernameProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(UsernameProperty, value)
        End Set
    End Property

    Public Property Password() As System.String
        Get
            Return CStr(MyBase.GetValue(PasswordProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(PasswordProperty, value)
        End Set
    End Property

    Public Property Proxy() As System.String
        Get
            Return CStr(MyBase.GetValue(ProxyProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(ProxyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Holds the two parts of an inventory number as split by GetAnlagennummer.
    ''' </summary>
    Public Structure Anlagennummer
        Dim anln1 As String
        Dim anln2 As String
    End Structure

    ''' <summary>
    ''' Shared across all instances and built only once, so the Proxy value of the first instance
    ''' that runs Execute applies to every later request.
    ''' </summary>
    Private Shared client As HttpClient

    Private _ds As TORTERIODataSource

    Private Property ds() As TORTERIODataSource
        Get
            Return _ds
        End Get
        Set(value As TORTERIODataSource)
            _ds = value
        End Set
    End Property

    ''' <summary>
    ''' Runs only when a DefaultConfigurationService is available; without it nothing is exported.
    ''' Any exception inside the loop stops the remaining headers and elements, is logged, and the
    ''' activity still reports Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Me.m_ExecutionContext = executionContext
        Dim config As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If config IsNot Nothing Then
            ' The property service is process-wide, so it is initialized and loaded only on the
            ' first run.
            If Not PropertyService.Initialized Then
                PropertyService.InitializeService("\", "\", "RKVView")
                PropertyService.Load()
            End If

            ds = config.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(ExportInventur))

            Try
                If client Is Nothing Then
                    ' The handler limits connections to TLS 1.2 and 1.3.
                    Dim clientHandler As HttpClientHandler = New HttpClientHandler() With {
                        .SslProtocols = System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls13
                    }
                    If Not String.IsNullOrEmpty(Proxy) Then
                        ' The False argument tells WebProxy not to bypass the proxy for local
                        ' addresses.
                        clientHandler.Proxy = New System.Net.WebProxy(Proxy, False)
                        clientHandler.UseProxy = True
                    End If
                    client = New HttpClient(clientHandler)
                End If

                Dim wf As IBaseWorkflowActivity = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

                If wf IsNot Nothing Then
                    WorkflowHelper.ReloadEventParam(executionContext)
                    m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                    m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
                End If

                Dim rows = GetData()

                For Each inventur As DataRow In rows.Rows
                    ' The elements column holds the DataTable that GetData attached, already
                    ' reduced to elements that have data.
                    For Each element As DataRow In inventur("elements").rows
                        ' Set by PrepareData through CreateXML, so it names the endpoint the
                        ' envelope was built for.
                        Dim currentEndpoint As String = ""

                        Dim xml = CreateXML(element, currentEndpoint)
                        Dim result = Send(xml.ToString, currentEndpoint)

                        ' Each element is stamped right after its own request, so an abort later
                        ' in the loop leaves already-sent elements marked.
                        Dim sql = New TORTERIO.BLL.InsertUpateManager(ds, "TORTERIO_DOX.PIDX_INVENTORY_Elements")
                        sql.AddDataParameter("API_Response", result)
                        sql.AddDataParameter("API_Date_Sent", Now)
                        sql.AddWhereParameter("INVENTORY_ELEMENT_UID", element("INVENTORY_ELEMENT_UID"))
                        sql.PerformUpdate()
                    Next

                    ' The header is stamped after all its elements, even when GetData left it with
                    ' no elements to send.
                    Dim sqlHeader = New TORTERIO.BLL.InsertUpateManager(ds, "TORTERIO_DOX.PIDX_INVENTORY_HEADER")
                    sqlHeader.AddDataParameter("API_Date_Sent", Now)
                    ' Appends a send marker to the existing comment, e.g. "Check" becomes "Check
                    ' (gesendet " plus the current time and ")".
                    sqlHeader.AddDataParameter("COMMENT", inventur("COMMENT").ToString + " (gesendet " + Now.ToString + ")")
                    sqlHeader.AddWhereParameter("INVENTORY_UID", inventur("INVENTORY_UID"))
                    sqlHeader.PerformUpdate()
                Next
            Catch ex As Exception
                Log.Error(ex.ToString, ex)
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Returns only headers in state 20 with no send date, each carrying an "elements" table; a
    ''' header whose element query fails is logged and dropped instead of aborting the run.
    ''' </summary>
    Private Function GetData() As DataTable
        Dim rows As DataTable
        rows = ds.RunQuery("SELECT INVENTORY_UID, DATE_BEGINN,COMMENT, CHUID FROM TORTERIO_DOX.PIDX_INVENTORY_HEADER WHERE API_DATE_SENT IS NULL and state = 20")
        rows.Columns.Add("elements", GetType(DataTable))

        ' Rows cannot be removed from a table while For Each walks it, so failures are collected
        ' and removed after the loop.
        Dim failedRows As New List(Of DataRow)

        'weiter abarbeiten
        For Each row As DataRow In rows.Rows
            Dim invalidElements As New List(Of DataRow)

            Try
                Dim strsql As String = "SELECT elem.*, pidx.hid, ass.id2, usr.[user] as [username], " & vbCrLf
                ' Splits the inventory number by position: characters 1 to 12 become anln1 and
                ' characters 14 to 17 become anln2, skipping the 13th; an empty or null number
                ' yields null for both.
                strsql &= "case when isnull(ot.Inventarnummer,'') <> '' then substring(ot.inventarnummer,1,12) else null end as anln1, " & vbCrLf
                strsql &= "case When isnull(ot.Inventarnummer,'') <> '' then substring(ot.inventarnummer,14,4) else null end as anln2, " & vbCrLf
                ' "INV-IDE_" is eight characters, so substring from position 9 keeps the rest,
                ' e.g. "INV-IDE_123" gives "123". In LIKE the underscore matches any single
                ' character.
                strsql &= "case When pidx.hid Like 'INV-IDE_%' then substring(pidx.hid,9,100) else NULL end as ZZIDE " & vbCrLf
                strsql &= "FROM TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS elem " & vbCrLf
                strsql &= "LEFT JOIN torterio_dox.pidx pidx On pidx.uid = elem.PIDX_UID " & vbCrLf
                strsql &= "left join torterio_dox.OT_INVENTAR ot On pidx.uid = ot.UID" & vbCrLf
                strsql &= "LEFT JOIN torterio_dox.pidx_assigns ass On ass.id1 = pidx.HID And ass.XID = 'BA1843A6-66B5-42FA-B232-005B224181C7' " & vbCrLf
                strsql &= "left join ixuser usr on usr.id = elem.chuid " & vbCrLf
                strsql &= "WHERE elem.INVENTORY_UID = @inventoryid " & vbCrLf
                ' Keeps only elements that have at least one data row.
                strsql &= "and elem.INVENTORY_ELEMENT_UID in (select INVENTORY_ELEMENT_UID from torterio_dox.PIDX_INVENTORY_ELEMENTS_DATA) " & vbCrLf
                ' This query gets a 180-second timeout.
                Dim elements = ds.RunQueryTimeOut(strsql, 180, ds.GetNewParameter("@inventoryid", row("INVENTORY_UID")))
                elements.Columns.Add("data", GetType(DataTable))

                For Each element As DataRow In elements.Rows
                    ' ROW_NUMBER per element and key, newest value_date first, keeps exactly one
                    ' row per key: the latest recorded value.
                    strsql = "SELECT * FROM (SELECT ROW_NUMBER() OVER (PARTITION BY INVENTORY_ELEMENT_UID,[key] ORDER BY value_date DESC) rownum,* " &
                                        "FROM TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS_DATA " &
                                        "WHERE INVENTORY_ELEMENT_UID = @elementid) AS a where rownum = 1"

                    Dim data = ds.RunQuery(strsql, ds.GetNewParameter("@elementid", element("INVENTORY_ELEMENT_UID")))
                    element("data") = data

                    ' Elements without data would produce an envelope with no scanned values, so
                    ' they are set aside and removed below.
                    If data.Rows.Count = 0 Then
                        invalidElements.Add(element)
                    End If
                Next

                For Each element As DataRow In invalidElements
                    elements.Rows.Remove(element)
                Next

                row("elements") = elements
            Catch ex As Exception
                failedRows.Add(row)
                LogHandler.LogError(Me.GetType(), $"Fehler beim holen der Daten für Inventur {row("INVENTORY_UID")}. Inventur wird übersprungen.", ex)
            End Try
        Next

        For Each row As DataRow In failedRows
            rows.Rows.Remove(row)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Builds a SOAP envelope with an empty header; the body holds one operation element whose
    ''' children come from PrepareData, followed by an empty RETURN element.
    ''' </summary>
    Private Function CreateXML(element As DataRow, ByRef currentEndpoint As String) As XDocument
        Dim xdoc As New XDocument
        Dim soapenv As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim urn As XNamespace = "urn:sap-com:document:sap:rfc:functions"

        'Envelope
        Dim xEnvelope As New XElement(soapenv + "Envelope",
                                New XAttribute(XNamespace.Xmlns + "soapenv", soapenv),
                                New XAttribute(XNamespace.Xmlns + "urn", urn))
        xEnvelope.SetAttributeValue(XNamespace.Xmlns + "urn", urn)
        xdoc.Add(xEnvelope)

        'Header
        Dim xHeader As New XElement(soapenv + "Header")
        xEnvelope.Add(xHeader)

        'Body
        Dim xBody As New XElement(soapenv + "Body")
        xEnvelope.Add(xBody)

        Dim elementData As Dictionary(Of String, String) = PrepareData(element, currentEndpoint)

        ' PrepareData must run first because it sets currentEndpoint. The operation name ends in
        ' "1" when that endpoint equals LangEndpoint and in "2" otherwise, so equal endpoint
        ' strings always give "1".
        Dim xImport As New XElement(urn + ("Z_ELIN_ANLAGE_CHG0" + If(currentEndpoint = LangEndpoint, "1", "2")), New XAttribute(XNamespace.Xmlns + "ns0", urn))
        xBody.Add(xImport)

        ' Each dictionary key becomes an unqualified child element holding its value as text.
        For Each key In elementData.Keys
            xImport.Add(New XElement(XName.Get(key), elementData(key)))
        Next

        xImport.Add(New XElement(XName.Get("RETURN")))
        Return xdoc
    End Function

    ''' <summary>
    ''' Planned elements go to LangEndpoint and also carry ZZIDE, ASSET and SUBNUMBER; others go to
    ''' KurzEndpoint. Most fields are paired with a matching "X" flag field.
    ''' </summary>
    Private Function PrepareData(element As DataRow, ByRef currentEndpoint As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)

        result.Add("COMPANYCODE", "0001")

        If element("IS_PLANNED") = True Then
            currentEndpoint = LangEndpoint
            result.Add("ZZIDE", element("zzide").ToString)

            result.Add("ASSET", element("anln1").ToString)
            result.Add("SUBNUMBER", element("anln2").ToString)
        Else
            currentEndpoint = KurzEndpoint
        End If

        Dim dateFound As Boolean = False

        For Each datarow As DataRow In DirectCast(element("data"), DataTable).Rows
            ' Because the data query returns one row per key, Add never meets a duplicate here;
            ' ROOM uses the indexer instead, so standort and abteilung overwrite each other and
            ' the later row wins.
            Select Case datarow("KEY")
                Case "ot_inventar:barcode"
                    result.Add("ZBARCODE", datarow("value").ToString)

                    If currentEndpoint = LangEndpoint Then
                        result.Add("ZBARCODEX", "X")
                    End If

                Case "ot_inventar:seriennummer"
                    result.Add("ZSERIAL_NO", datarow("value").ToString)
                    result.Add("ZSERIAL_NOX", "X")

                Case "pidx_assigns:raumzuweisung"
                    result.Add("LOCATION", GetRaum(datarow("value").ToString))
                    result.Add("LOCATIONX", "X")

                Case "ot_inventar:standort"
                    result("ROOM") = datarow("value").ToString
                    result("ROOMX") = "X"

                Case "ot_inventar:abteilung"
                    ' Only the first eight characters of the department value are used as the
                    ' room.
                    result("ROOM") = Left(datarow("value"), 8)
                    result("ROOMX") = "X"

                Case "ot_inventar:kostenstelle"
                    ' Pads non-empty values with leading zeros to ten characters, the length of
                    ' the template string, e.g. "4711" becomes "0000004711"; an empty value stays
                    ' empty.
                    result.Add("KOSTL", If(datarow("value").ToString = "", "", datarow("value").ToString.PadLeft("0000111610".Length, "0"c)))
                    result.Add("KOSTLX", "X")

                Case "pidx_inventory_elements_data:scanned_date"
                    result.Add("INVENTORYDATE", CDate(datarow("value_date")).ToString("yyyy-MM-dd"))
                    result.Add("INVENTORYDATEX", "X")
                    dateFound = True
            End Select
        Next

        Dim strUser As String = element("username").ToString

        ' Falls back to the element's own scanned_date only when no scanned_date data row was
        ' found, which keeps INVENTORYDATE from being added twice.
        If Not dateFound AndAlso Not element("scanned_date").ToString = String.Empty Then
            result.Add("INVENTORYDATE", CDate(element("scanned_date")).ToString("yyyy-MM-dd"))
            result.Add("INVENTORYDATEX", "X")
        End If

        ' Keeps the part after the first backslash, upper-cased: "ABC\xyz" gives "XYZ". With no
        ' backslash, IndexOf returns -1, so the whole name is used.
        result.Add("USER_CHG", strUser.Substring(strUser.IndexOf("\") + 1).ToUpper)
        result.Add("USER_ORD", strUser.Substring(strUser.IndexOf("\") + 1).ToUpper)
        Return result
    End Function

    ''' <summary>
    ''' Splits at the first hyphen: "123-4" gives anln1 "123" and anln2 "4". A null or DBNull number
    ''' gives an empty structure.
    ''' </summary>
    Private Function GetAnlagennummer(ident As Guid) As Anlagennummer
        Dim strnr = ds.GetValue("SELECT Inventarnummer FROM torterio_dox.ot_inventar WHERE UID = @uid",
                        ds.GetNewParameter("@uid", ident))

        If Not TORTERIO.BLL.FMCommon.IsDBNullOrNothing(strnr) Then
            Return New Anlagennummer With {
                .anln1 = strnr.ToString.Substring(0, strnr.ToString.IndexOf("-")),
                .anln2 = strnr.ToString.Substring(strnr.ToString.IndexOf("-") + 1)
            }
        Else
            Return New Anlagennummer
        End If
    End Function

    ''' <summary>
    ''' Looks up the room by rkv_id and joins the property on its first six characters. The text
    ''' passed to the database function is sapnr, or kbez2 when sapnr is empty, followed by a space
    ''' and the door number.
    ''' </summary>
    Private Function GetRaum(rkvid As String) As String
        Return ds.GetValue("SELECT dbo.RKVStandortToLORVEMEXStandort(coalesce(nullif(sapnr,''),kbez2) + ' ' + tuersnr) from qrr_raum raum left join T_LIEGENSCHAFT lieg on left(raum.rkv_id,6) = lieg.LIEGID where rkv_id = @rkvid",
                        ds.GetNewParameter("@rkvid", rkvid))

    End Function

    ''' <summary>
    ''' Returns the response body as text whether or not the HTTP status shows success. On failure
    ''' it returns the exception text serialized as an XML string when the task itself faulted, and
    ''' Nothing otherwise; Execute stores either value as API_Response.
    ''' </summary>
    Private Function Send(data As String, currentEndpoint As String) As String
        ' The Basic credential is "Username:Password" encoded as UTF-8 and then Base64.
        Dim toBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Me.Username & ":" & Me.Password)
        ' The credentials are written into each request's own headers on every call,
        ' so each request carries the current instance's Username and Password.
        Dim content = New StringContent(data, System.Text.Encoding.UTF8, "application/xml")
        Log.Info("Sende Request an " + System.Web.HttpUtility.HtmlDecode(currentEndpoint))
        ' The endpoint is HTML-decoded before use, so a stored "&amp;" becomes "&". The call
        ' blocks on Result until the reply arrives.
        Dim request = New HttpRequestMessage(HttpMethod.Post, System.Web.HttpUtility.HtmlDecode(currentEndpoint))
        request.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", System.Convert.ToBase64String(toBytes))
        request.Content = content
        Dim task = client.SendAsync(request)
        Try
            ' Blocking on Result wraps any failure of the send or the read in an
            ' AggregateException, which the handler below catches.
            Return task.Result.Content.ReadAsStringAsync.Result
        Catch ex As Exception
            Log.Error("Fehler beim Senden: " & vbCrLf & ex.ToString)
            If Not task.Exception Is Nothing Then
                Log.Error("Exception: " & vbCrLf & task.Exception.ToString)
                Dim stringwriter As StringWriter = New StringWriter()
                ' Serializing ex.ToString as a string wraps it in a string element and escapes its
                ' text.
                Dim serializer As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(String))
                Dim xmlWriter As New Xml.XmlTextWriter(stringwriter)
                serializer.Serialize(xmlWriter, ex.ToString)
                xmlWriter.Flush()
                Return stringwriter.ToString
            Else
                Return Nothing
            End If
        End Try
    End Function
End Class
