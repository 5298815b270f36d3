' Sends one work order from the "FM" data source to an external ticket service as a new ticket, as
' a single workflow activity. Execute first uploads the order's stored documents through
' GetDocuments and collects the upload tokens, then builds a contact from the reporter data and
' fills the issue through FillAuftragForSendRequest. It serializes the payload with Json.NET and
' posts it through one of the async helpers, blocking up to 20 seconds for each request. Every
' query is keyed by AuftragsId, every request carries APIKey as a header, and LogWeiterleitung
' records each outcome in WEITERLEITEN_MP2.
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports System
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Xml
Imports TORTERIO.PM.BasicActivities.RedmineCreateTicketParametersObject
Imports System.Threading.Tasks
Imports TORTERIO.XMLStructure

<Serializable()>
Public Class SendPostRequest_MP2
    Inherits System.Workflow.ComponentModel.Activity

    'Für Tests an RKV Test schicken
    Public Const RKV_TEST_PROJECT_ID As Integer = 656

    ''' <summary>
    ''' FillAuftragForSendRequest picks one of these project IDs from the location prefix; the
    ''' tracker, status and priority IDs below are set unchanged on every issue.
    ''' </summary>
    Public Const LMZ_PROJECT_ID As Integer = 324
    Public Const LMZSP_PROJECT_ID As Integer = 325
    Public Const SUPPORT_TRACKER_ID As Integer = 5
    Public Const OFFEN_STATUS_ID As Integer = 1
    Public Const NORMAL_PRIORITY_ID As Integer = 2

    'Production
    Public Const MP2LINK_HELPDESK As String = "https://tickets.example/helpdesk/create_ticket.json"
    ''' <summary>
    ''' GetDocuments appends the escaped "Label.ext" file name here, and the server's XML reply
    ''' carries the upload token.
    ''' </summary>
    Public Const MP2LINK_FILEUPLOAD As String = "https://tickets.example/uploads.xml?filename="

    Public Shared AuftragsIdProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AuftragsId", GetType(System.String), GetType(SendPostRequest_MP2))
    Public Property AuftragsId() As String
        Get
            Return CType(MyBase.GetValue(SendPostRequest_MP2.AuftragsIdProperty), String)
        End Get
        Set(value As String)
            MyBase.SetValue(SendPostRequest_MP2.AuftragsIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sent as the API key header on every request, both document uploads and ticket creation.
    ''' </summary>
    Public Shared APIKeyProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("APIKey", GetType(System.String), GetType(SendPostRequest_MP2))
    Public Property APIKey() As String
        Get
            Return CType(MyBase.GetValue(SendPostRequest_MP2.APIKeyProperty), String)
        End Get
        Set(value As String)
            MyBase.SetValue(SendPostRequest_MP2.APIKeyProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' Without the configuration service there is no data source, so the Try body is skipped
        ' and the activity closes without sending or logging anything.
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        Dim wfc As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

        Dim ds As TORTERIODataSource = Nothing
        If configService IsNot Nothing Then
            ds = configService.GetOrCreateDatasource("FM")
        End If

        Try
            Dim baseUrl As String
            Dim t As Task(Of Tuple(Of Integer, String))
            Dim createticket As Boolean = False
            If configService IsNot Nothing AndAlso ds IsNot Nothing Then

                Dim jsonContent As Object
                ' New Parameterobject with parameters
                Dim newRedmineObject As New RedmineCreateTicketParametersObject.RootObject
                ' Documents are uploaded first because the issue refers to them only by the tokens
                ' the upload endpoint returns. These uploads happen even if the location check
                ' below later rejects the order.
                Dim documents As Dictionary(Of String, String) = GetDocuments(ds)

                ' A reporter row switches the request to the helpdesk endpoint with an attached
                ' contact; with no row createticket stays False and the plain issue endpoint is
                ' used.
                Dim contact As Object = FillContactForSendRequest(ds)
                If contact IsNot Nothing Then
                    Dim ticket As Object = New RedmineCreateTicketParametersObject.TicketObjectWithContact
                    ticket.contact = contact
                    newRedmineObject.ticket = ticket
                    createticket = True
                End If


                If Not FillAuftragForSendRequest(ds, newRedmineObject.ticket.issue, documents) Then
                    LogWeiterleitung(ds, True, "Ticket-Standort stimmt nicht mit einem der Projekte überein")
                    ' This path ends the activity without sending; like every other outcome,
                    ' including exceptions, it ends with Closed.
                    Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
                End If
                If createticket Then
                    jsonContent = JsonConvert.SerializeObject(newRedmineObject)
                    t = Task.Run(Function() SendPostRequestWithAuthHeaderAsync(MP2LINK_HELPDESK, jsonContent, APIKey, "application/json"))

                Else

                    ' The issue-only payload wraps the same issue object filled above, so both
                    ' branches send identical issue fields.
                    Dim newRedmineIssueObject As New RedmineCreateTicketParametersObject.RootObject2
                    newRedmineIssueObject.issue = newRedmineObject.ticket.issue
                    jsonContent = JsonConvert.SerializeObject(newRedmineIssueObject)
                    baseUrl = "https://tickets.example/issues.json"
                    t = Task.Run(Function() SendPostRequestWithAuthHeaderAsync(baseUrl, jsonContent, APIKey, "application/json"))

                End If

                ' Blocks up to 20 000 ms. A Nothing result means a 2xx status; any other result
                ' carries the status code and response body. A timeout only stops the waiting,
                ' while a faulted request makes Wait throw into the Catch.
                If t.Wait(20000) Then
                    If t.Result IsNot Nothing Then
                        LogWeiterleitung(ds, True, "Ticket konnte nicht erstellt werden, Error: " & t.Result.Item1 & ", " & t.Result.Item2)
                    Else
                        LogWeiterleitung(ds, False, Nothing)
                    End If
                Else
                    LogWeiterleitung(ds, True, "Ticket konnte nicht erstellt werden, (Timeout)")
                End If



            End If

        Catch ex As Exception
            ' Without a workflow context the exception is swallowed, with no error event and no
            ' log entry.
            If wfc IsNot Nothing Then
                CreateErrorEvent(ds, ex, wfc.EventSenderId, wfc.Bereich, wfc.SubBereich)
                ' The current time is appended to the message so the entry can be matched with the
                ' error event.
                LogWeiterleitung(ds, True, "Error bei der Activity siehe ErrorEvent" & Date.Now)
            End If
        End Try

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function


    Private Function FillAuftragForSendRequest(ds As TORTERIODataSource, newAuftrag As IssueObject, documents As Dictionary(Of String, String)) As Boolean
        ' SQL Server's SUBSTRING with start 0 and length 7 yields only the first six characters;
        ' for example, a Standort of "0000031A" gives liegid "000003".
        Dim query As String = "select *,SUBSTRING(Standort,0,7) as liegid from ATV_AUFTRAG where ID = @atid" & vbCrLf
        ' Takes the first row for this order ID; its liegid decides the project.
        Dim auftrag As DataRow = ds.RunQuery(query, {ds.GetNewParameter("atid", AuftragsId)})(0)

        Dim melderTable As DataTable = GetMelderFromTicket(ds)
        If auftrag("liegid") Is Nothing OrElse IsDBNull(auftrag("liegid")) Then
            Return False
        End If
        ' Only the prefixes 000003 and 000004 map to a project; any other value returns False,
        ' and the activity closes without sending.
        If auftrag("liegid") = "000003" Then
            newAuftrag.project_id = LMZ_PROJECT_ID
        ElseIf auftrag("liegid") = "000004" Then
            newAuftrag.project_id = LMZSP_PROJECT_ID

        Else
            Return False
        End If
        newAuftrag.priority_id = NORMAL_PRIORITY_ID
        newAuftrag.tracker_id = SUPPORT_TRACKER_ID
        newAuftrag.status_id = OFFEN_STATUS_ID
        ' Null fields become empty strings; for example, Auftragsnummer "A17" and Kurztitel
        ' "Heizung" give "A17 - Heizung".
        newAuftrag.subject = If(IsDBNull(auftrag.Item("Auftragsnummer")), "", auftrag.Item("Auftragsnummer")) & " - " & If(IsDBNull(auftrag("Kurztitel")), "", auftrag("Kurztitel"))

        ' Reporter details appear in the description only when the ticket query returns a row, and
        ' only the first row is used.
        If melderTable.Rows.Count > 0 Then
            Dim melder As DataRow = melderTable(0)

            ' Category 10639 replaces Kurztitel in the subject with the fixed text "Ein-Austritt".
            ' DBNull is tested first so the comparison never sees it.
            If Not IsDBNull(auftrag("Kategorie")) AndAlso auftrag("Kategorie") IsNot Nothing AndAlso auftrag("Kategorie") = 10639 Then
                newAuftrag.subject = If(IsDBNull(auftrag.Item("Auftragsnummer")), "", auftrag.Item("Auftragsnummer")) & " - Ein-Austritt"
            End If
            ' Builds Bemerkung, then " - StatusBem" only when that is non-empty, then " / Melder:
            ' " followed by person, email and phone separated by spaces. Nulls become empty
            ' strings.
            newAuftrag.description = If(IsDBNull(auftrag("Bemerkung")), "", auftrag("Bemerkung")) & If(IsDBNull(auftrag("StatusBem")) OrElse auftrag("StatusBem") = String.Empty, "", " - " & auftrag("StatusBem")) & " / Melder: " & If(IsDBNull(melder.Item("Person")), "", melder.Item("Person")) & " " & If(IsDBNull(melder.Item("Email")), "", melder.Item("Email")) & " " & If(IsDBNull(melder.Item("telnr")), "", melder.Item("telnr"))
        Else
            newAuftrag.description = If(IsDBNull(auftrag("Bemerkung")), "", auftrag("Bemerkung")) & If(IsDBNull(auftrag("StatusBem")) OrElse auftrag("StatusBem") = String.Empty, "", " - " & auftrag("StatusBem"))


        End If


        ' Each upload token from GetDocuments becomes one upload entry. A Nothing dictionary,
        ' which GetDocuments returns when the order has no documents, adds none.
        If documents IsNot Nothing Then
            For Each document As KeyValuePair(Of String, String) In documents
                Dim u As New Upload
                u.token = document.Key
                u.filename = document.Value
                u.description = "Aus RKV-View importiertes Dokument"
                Dim parts As String() = Split(document.Value, ".")
                ' The content type is the text after the last dot; for example, "Plan.v2.pdf"
                ' gives "pdf". Names built by GetDocuments always contain a dot.
                u.content_type = parts(parts.Count - 1)
                newAuftrag.uploads.Add(u)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Delegates with Nothing as the documents, so no uploads are attached.
    ''' </summary>
    Private Function FillAuftragForSendRequest(ds As TORTERIODataSource, newAuftrag As IssueObject) As Boolean
        Return FillAuftragForSendRequest(ds, newAuftrag, Nothing)
    End Function

    ''' <summary>
    ''' Returns Nothing when the ticket query has no row, which makes Execute send a plain issue. A
    ''' null name or email is replaced by placeholder text.
    ''' </summary>
    Private Function FillContactForSendRequest(ds As TORTERIODataSource) As Object
        Dim melder As ContactObject = New ContactObject

        Dim melderTable As DataTable = GetMelderFromTicket(ds)
        Dim melderDr As DataRow
        If melderTable.Rows.Count > 0 Then
            melderDr = melderTable.Rows(0)
        Else
            Return Nothing
        End If


        melder.first_name = If(melderDr Is Nothing OrElse IsDBNull(melderDr("Person")), "Kein Name", melderDr("Person"))
        melder.email = If(melderDr Is Nothing OrElse IsDBNull(melderDr("Email")), "Keine Email", melderDr("Email"))
        Return melder
    End Function
    Private Function GetDocuments(ds As TORTERIODataSource) As Dictionary(Of String, String)
        Dim url As String
        Dim docBytes As Byte()

        ' Joins the order through its Auftragsnummer to the document index and the binary table,
        ' giving one row per stored document.
        Dim query As String = "select docbin.DocumentData,docbin.BinaryFormat,tDoc.Name As docname,tDoc.Ext,tDoc.Label from ATV_Auftrag auf " & vbCrLf
        query += "inner join ixDoc tDoc on tDoc.RKVID = auf.Auftragsnummer" & vbCrLf
        query += "inner join T_DOC_BIN docbin on docbin.DocId = tDoc.ID" & vbCrLf
        query += "where auf.ID = @atid" & vbCrLf

        Dim dt As DataTable = ds.RunQuery(query, {ds.GetNewParameter("atid", AuftragsId)})
        If dt.Rows.Count > 0 Then
            Dim upload_stoken As String
            Dim docData As Dictionary(Of String, String) = New Dictionary(Of String, String)
            For Each dr As Object In dt.Rows

                ' A BinaryFormat of 0 marks compressed data, which is decompressed before upload.
                ' Null or any other value sends the stored bytes as they are.
                If dr("BinaryFormat") Is Nothing OrElse IsDBNull(dr("BinaryFormat")) Then
                    docBytes = dr("DocumentData")
                Else
                    If dr("BinaryFormat") = 0 Then
                        docBytes = BLL.Documents.Document.GetDecompressedData(dr("DocumentData"))
                    Else
                        docBytes = dr("DocumentData")
                    End If
                End If
                ' The "Label.ext" file name is escaped for the query string; a null label or
                ' extension becomes "KeinName" or "KeinTyp".
                url = MP2LINK_FILEUPLOAD & Uri.EscapeDataString(If(IsDBNull(dr("Label")), "KeinName", dr("Label")) & "." & If(IsDBNull(dr("ext")), "KeinTyp", dr("ext")))
                Dim t As Object = Task.Run(Function() SendPostRequestForDocumentWithAuthHeaderAsync(url, docBytes, APIKey, "application/octet-stream"))
                ' Each upload is awaited up to 20 000 ms before the next row, so uploads run one
                ' at a time. A failed or timed-out upload is logged and the loop carries on, so
                ' the ticket is created with the remaining documents.
                If t.Wait(20000) Then
                    If t.Result IsNot Nothing Then
                        ' Only status 201 counts as a stored upload, and the token is read from
                        ' the first "token" element of the XML body. A repeated token would make
                        ' Add throw, ending Execute in its Catch.
                        If t.Result.Item1 = 201 AndAlso t.Result.Item2 IsNot Nothing Then
                            Dim xmlDoc As New XmlDocument
                            ' Setting XmlResolver to Nothing keeps the parser from resolving
                            ' external resources referenced by the response.
                            xmlDoc.XmlResolver = Nothing
                            xmlDoc.LoadXml(t.Result.Item2)
                            upload_stoken = xmlDoc.GetElementsByTagName("token")(0).InnerText()
                            docData.Add(upload_stoken, If(IsDBNull(dr("Label")), "KeinName", dr("Label")) & "." & If(IsDBNull(dr("ext")), "KeinTyp", dr("ext")))
                        Else
                            LogWeiterleitung(ds, True, "Dokumente konnten nicht gespeichert werden, Error: " & t.Result.Item1.ToString & ", " & t.Result.Item2.ToString())
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    LogWeiterleitung(ds, True, "Dokumente konnten nicht gespeichert werden, (Timeout)")

                End If
            Next
            Return docData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates the WEITERLEITEN_MP2 row whose AuftragSenderID equals AuftragsId. Success writes
    ''' only SendDate and leaves hasError untouched. Each error overwrites Errormessage, so when
    ''' several calls log errors, such as a document upload and then the ticket, only the last
    ''' message remains.
    ''' </summary>
    Private Sub LogWeiterleitung(ds As TORTERIODataSource, hasError As Boolean, errorMessage As String)

        If Not hasError Then
            Dim updinserter2 As New BLL.InsertUpateManager(ds, "WEITERLEITEN_MP2")
            updinserter2.AddDataParameter("SendDate", Date.Now)
            ' Bestehendes Datum/Uhrzeit ersetzen
            updinserter2.AddWhereParameter("AuftragSenderID", AuftragsId)
            updinserter2.PerformUpdate()
        Else
            Dim updinserter As New BLL.InsertUpateManager(ds, "WEITERLEITEN_MP2")
            updinserter.AddDataParameter("hasError", 1)
            updinserter.AddDataParameter("Errormessage", errorMessage)
            updinserter.AddWhereParameter("AuftragSenderID", AuftragsId)
            updinserter.PerformUpdate()

        End If

    End Sub


    ''' <summary>
    ''' Reads the reporter's name, email and phone from the ticket XML linked to the order. SQL
    ''' replaces an empty or null email with a fixed fallback address, so Email is never null. Both
    ''' FillContactForSendRequest and FillAuftragForSendRequest call this, so it runs twice per
    ''' execution.
    ''' </summary>
    Private Function GetMelderFromTicket(ds As TORTERIODataSource) As DataTable
        Dim query As String = "select " & vbCrLf
        query += "[dbo].[GetXmlValue](Ticket,'sfperson') as Person," & vbCrLf
        query += " case when ISNULL([dbo].[GetXmlValue](Ticket,'sfemail'), '') = '' then 'haustechnik@kunde.example' else [dbo].[GetXmlValue](Ticket,'sfemail') end as  Email," & vbCrLf
        query += "[dbo].[GetXmlValue](Ticket,'sftel') as telnr" & vbCrLf
        query += "From Q_OT_TICKETS where AT_ID = @atid" & vbCrLf

        Return ds.RunQuery(query, {ds.GetNewParameter("atid", AuftragsId)})

    End Function

    ''' <summary>
    ''' Creates a client per call with the API key header and posts the JSON as UTF-8. It returns
    ''' Nothing for any 2xx status, so callers treat any non-Nothing result as failure.
    ''' </summary>
    Public Async Function SendPostRequestWithAuthHeaderAsync(url As String, jsonContent As String, apiKey As String, contentType As String) As Task(Of Tuple(Of Integer, String))
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Add("X-Redmine-API-Key", apiKey)

            Dim content As New StringContent(jsonContent, Encoding.UTF8, contentType)
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(url, content)
            If response.IsSuccessStatusCode Then
                ' Handle a successful response
                Return Nothing
            Else
                ' Handle an unsuccessful response
                Dim e As String = Await response.Content.ReadAsStringAsync()
                Return New Tuple(Of Integer, String)(response.StatusCode, e)
            End If

        End Using
    End Function

    ''' <summary>
    ''' Unlike the JSON variant, it also returns the status and body on success, because the caller
    ''' needs the body to read the upload token.
    ''' </summary>
    Public Async Function SendPostRequestForDocumentWithAuthHeaderAsync(url As String, jsonContent As Byte(), apiKey As String, contentType As String) As Task(Of Tuple(Of Integer, String))
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Add("X-Redmine-API-Key", apiKey)

            Dim content As New ByteArrayContent(jsonContent)
            ' Parse takes the media type string as given; the only caller passes
            ' "application/octet-stream".
            content.Headers.ContentType = MediaTypeHeaderValue.Parse(contentType)
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(url, content)
            If response.IsSuccessStatusCode Then
                ' Handle a successful response
                Dim s As String = Await response.Content.ReadAsStringAsync()
                Return New Tuple(Of Integer, String)(response.StatusCode, s)
            Else
                ' Handle an unsuccessful response
                Dim e As String = Await response.Content.ReadAsStringAsync()
                Return New Tuple(Of Integer, String)(response.StatusCode, e)
            End If


        End Using
    End Function

End Class
