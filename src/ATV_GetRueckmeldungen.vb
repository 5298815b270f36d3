' Two workflow activities that pull completion feedback for work orders and write it into the FM
' data source. ATV_GetRueckmeldungen polls a web service in two phases. First, if AcceptUrl is
' set, it confirms unaccepted orders and sets their accepted status. Then, if Url is set, it
' downloads an XML answer per unanswered order, updates the order and its first position, copies
' the attached documents, and optionally books an invoice linked to the position and to matching
' documents. ATV_Rueckmeldung applies the same order, position and invoice steps to a single
' ticket, whose fields LoadTicket gathers from the query columns and the Ticket XML. Both get the
' data source through DefaultConfigurationService and turn any exception into an error event and a
' Faulting result.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports log4net

''' <summary>
''' Rows are flagged accepted or answered only after their data is written, so a row that is skipped
''' or fails before the flag is requested again on a later run.
''' </summary>
<Serializable()>
Public Class ATV_GetRueckmeldungen
    Inherits Activity

#Region "Log4Net Init"
    ''' <summary>
    ''' Marked NonSerialized so the logger is left out when the workflow persists the activity;
    ''' after deserialization the field is Nothing.
    ''' </summary>
    <NonSerialized()> Friend Log As ILog
#End Region

    ''' <summary>
    ''' Status number written to an order once its answer has been imported; as a dependency
    ''' property it can be bound by the workflow.
    ''' </summary>
    Public Shared Shadows AuftragStatusProperty As DependencyProperty = DependencyProperty.Register("AuftragStatus", GetType(Integer), GetType(ATV_GetRueckmeldungen))
    ''' <summary>
    ''' Status number set on an order when the accept call returns a non-empty response.
    ''' </summary>
    Public Shared Shadows AuftragAcceptedStatusProperty As DependencyProperty = DependencyProperty.Register("AuftragAcceptedStatus", GetType(Integer), GetType(ATV_GetRueckmeldungen))
    Public Shared Shadows UrlProperty As DependencyProperty = DependencyProperty.Register("Url", GetType(String), GetType(ATV_GetRueckmeldungen), New PropertyMetadata("http://cloudservices.example/RKVViewWeb/Ticketing/Ticketing/GetAuftragsRueckmeldung?atvuid=@answerid"))
    ''' <summary>
    ''' Defaults to empty, which skips the accept phase entirely.
    ''' </summary>
    Public Shared Shadows AcceptUrlProperty As DependencyProperty = DependencyProperty.Register("AcceptUrl", GetType(String), GetType(ATV_GetRueckmeldungen), New PropertyMetadata(""))

    Public Property Url() As String
        Get
            Return CStr(GetValue(UrlProperty))
        End Get
        Set(ByVal value As String)
            SetValue(UrlProperty, value)
        End Set
    End Property

    Public Property AcceptUrl() As String
        Get
            Return CStr(GetValue(AcceptUrlProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AcceptUrlProperty, value)
        End Set
    End Property

    Public Property AuftragStatus() As Integer
        Get
            Return CInt(GetValue(AuftragStatusProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(AuftragStatusProperty, value)
        End Set
    End Property

    Public Property AuftragAcceptedStatus() As Integer
        Get
            Return CInt(GetValue(AuftragAcceptedStatusProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(AuftragAcceptedStatusProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs the accept phase, then the answer phase, using one WebClient and one data source; the
    ''' phases are independent, so either URL may be empty.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' Without the configuration service nothing is done and the activity still closes
        ' normally.
        Dim dc As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not dc Is Nothing Then
            Dim ds As TORTERIODataSource = dc.GetOrCreateDatasource("FM")
            ' May be Nothing; it is only used to report errors.
            Dim wi As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            Try
                Dim wc As New System.Net.WebClient
                If AcceptUrl <> String.Empty Then
                    ' Accept phase: each unaccepted row is confirmed by a GET, and any non-empty
                    ' response counts as acceptance.
                    Dim dt As DataTable = FMAuftragsverwaltung.GetUnAcceptedATV(ds)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If wc.DownloadString(AcceptUrl.Replace("@answerid", dr("AnswerId").ToString)) <> String.Empty Then
                                Dim id As Integer = CType(dr("AtvId"), Integer)
                                ' Rows with an AtvId of 0 or less are neither updated nor flagged,
                                ' so they are requested again on every run.
                                If id > 0 Then
                                    Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, id)

                                    If Not auftrag Is Nothing Then
                                        auftrag("StatusNum") = AuftragAcceptedStatus
                                        ' StatusBem holds the status text looked up for the same
                                        ' number, keeping it in step with StatusNum.
                                        auftrag("StatusBem") = FMAuftragsverwaltung.GetStatusByNum(ds, AuftragAcceptedStatus)

                                        FMAuftragsverwaltung.SaveAuftrag(ds, auftrag.Row, 0)
                                    End If

                                    ' The row is flagged accepted even when no order is found for
                                    ' the id, so the request is not repeated.
                                    FMAuftragsverwaltung.UpdateAtvMailSendIsAccepted(ds, CType(dr("AnswerId"), Guid), True)
                                End If
                            End If
                        Next
                    End If
                End If
                If Url <> String.Empty Then
                    ' Answer phase: an empty response leaves the row unanswered for the next run.
                    Dim dt As DataTable = FMAuftragsverwaltung.GetUnAnsweredATV(ds)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim result As String = wc.DownloadString(Url.Replace("@answerid", dr("AnswerId").ToString))
                            If result <> String.Empty Then
                                Dim el As XElement = XElement.Parse(result)
                                ' The response root must have Dokumente and Ticket children; if
                                ' either is missing, an exception is thrown here or at the first
                                ' ticket lookup, the catch block ends the run, and the remaining
                                ' rows wait for a later run.
                                Dim docs As IEnumerable(Of XElement) = el.Element("Dokumente").Elements("Document")
                                Dim ticket As XElement = el.Element("Ticket")


                                Dim atvid As Integer
                                Dim beschr As String = String.Empty
                                Dim durchfuehrung As String = String.Empty
                                Dim kosten As String = String.Empty
                                Dim rechnungsnr As String = String.Empty

                                atvid = CType(dr("AtvId"), Integer)

                                ' Each ticket field is optional; a missing element leaves the
                                ' value empty, and empty values are not written to the order
                                ' below.
                                If Not ticket.Element("beschr") Is Nothing Then beschr = ticket.Element("beschr").Value
                                If Not ticket.Element("durchfuehrung") Is Nothing Then durchfuehrung = ticket.Element("durchfuehrung").Value
                                If Not ticket.Element("kosten") Is Nothing Then kosten = ticket.Element("kosten").Value
                                If Not ticket.Element("rechnungsnr") Is Nothing Then rechnungsnr = ticket.Element("rechnungsnr").Value

                                If atvid > 0 Then
                                    Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, atvid)


                                    If Not auftrag Is Nothing Then
                                        auftrag("StatusNum") = AuftragStatus
                                        auftrag("StatusBem") = FMAuftragsverwaltung.GetStatusByNum(ds, AuftragStatus)
                                        If beschr <> String.Empty Then auftrag("TechBemerkung") = beschr
                                        ' The date text is right-padded with zeros and cut to 14
                                        ' characters before FromX14Date converts it, so a value of
                                        ' 8 digits gets six zeros appended and a longer value
                                        ' loses everything after character 14.
                                        If durchfuehrung <> String.Empty Then auftrag("Erledigungsdatum") = FMCommon.FromX14Date(Left(durchfuehrung & "00000000000000", 14))

                                        ' The order is saved before positions and documents, so a
                                        ' failure later in this row still leaves the new status
                                        ' stored while the row stays unanswered.
                                        FMAuftragsverwaltung.SaveAuftrag(ds, auftrag.Row, 0)

                                        Dim kostenit As Double = 0
                                        If kosten <> String.Empty Then
                                            ' A value that does not parse with the current culture
                                            ' leaves kostenit at 0.
                                            Double.TryParse(kosten, kostenit)
                                        End If

                                        Dim dtPos As DataTable = FMAuftragsverwaltung.GetPositions(ds, CStr(atvid))
                                        Dim posid As Integer = 0
                                        ' Only the first position of the order receives the cost
                                        ' and the IAntrag flag; posid stays 0 when the order has
                                        ' no positions, which later skips the invoice link.
                                        If Not dtPos Is Nothing AndAlso dtPos.Rows.Count > 0 Then
                                            Dim drPos As DataRow = dtPos.Rows(0)

                                            drPos("Kosten") = kostenit
                                            drPos("IAntrag") = True

                                            FMAuftragsverwaltung.SaveAuftrag(ds, drPos, 0)
                                            posid = CInt(drPos("ID"))
                                        End If

                                        'add documents
                                        For Each d As XElement In docs
                                            ' Each Document element is parsed and stored under the
                                            ' order number; inserting these before the invoice
                                            ' step lets the label search below find documents from
                                            ' this same answer.
                                            Dim dokument As Document = Document.FromXmlString(d.ToString)
                                            dokument.Id = 0
                                            dokument.Key = CStr(auftrag("Auftragsnummer"))
                                            dokument.KeyType = DocumentHelper.DocumentKeyType.AuftragsNr
                                            dokument.Category = 2001 '2001 - Auftrag -- somit landen die Rueckmeldungen direkt im Docstore
                                            dokument.Word = 1
                                            dokument.SourceFile = dokument.DestFile
                                            FMDocuments.InsertDocument(ds, dokument, 0, Nothing)
                                        Next

                                        If rechnungsnr <> String.Empty Then
                                            ' The invoice row gets Mwst 20 and a gross amount of
                                            ' net times 1.2, e.g. kosten 250 gives Bruttobetrag
                                            ' 300; the audit and date columns are filled in SQL.
                                            Dim sqlInsert = "INSERT INTO T_RV_Rechnungen (Rechnungsnr,Nettobetrag,Mwst,Bruttobetrag,CRDAT,CRUID,CHDAT,CHUID,VorbuchNrJahr,VorbuchNr,FirmenID,LiegID,Rechnungsdatum,Rechnungstyp) VALUES (@nr,@netto,20,@brutto,GETDATE(),0,GETDATE(),0,DATEPART(YEAR,GETDATE()),@vorbuchnr,@firma,@liegid,GETDATE(),2)"

                                            Dim prms As New List(Of Common.DbParameter)
                                            prms.Add(ds.GetNewParameter("@nr", rechnungsnr))
                                            prms.Add(ds.GetNewParameter("@netto", kostenit))
                                            prms.Add(ds.GetNewParameter("@brutto", kostenit * 1.2))
                                            prms.Add(ds.GetNewParameter("@vorbuchnr", "Auftrag " & auftrag("Auftragsnummer").ToString))
                                            prms.Add(ds.GetNewParameter("@firma", auftrag("Firma")))
                                            ' Standort is cut to its first 10 characters before it
                                            ' is stored as LiegID.
                                            prms.Add(ds.GetNewParameter("@liegid", Left(auftrag("Standort").ToString, 10)))
                                            ds.ExcecuteNonQuery(sqlInsert, prms.ToArray)

                                            ' The new invoice id is the highest autoid of this
                                            ' invoice number right after the insert, so an invoice
                                            ' another run inserts meanwhile is not taken.
                                            Dim newid As Integer = CInt(Val(Convert.ToString(ds.GetValue("SELECT MAX(AutoID) AS AutoID FROM T_RV_Rechnungen WHERE Rechnungsnr = @nr", ds.GetNewParameter("@nr", rechnungsnr)))))
                                            'Rechnung mit ATV Position verknuepfen
                                            If posid > 0 AndAlso newid > 0 Then
                                                ' The invoice is linked to the position only when
                                                ' both ids are known.
                                                ds.ExcecuteNonQuery("insert into ATV_Pos_Rechnung(posid,Rechnungsid) values (" & posid & "," & newid & ")")
                                            End If

                                            ' Every document stored under the order number is
                                            ' checked, including those just inserted from this
                                            ' answer.
                                            Dim dtDocs As DataTable = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.AuftragsNr, CStr(auftrag("Auftragsnummer")))
                                            If Not dtDocs Is Nothing AndAlso dtDocs.Rows.Count > 0 Then
                                                For Each drDoc As DataRow In dtDocs.Rows
                                                    ' Case-insensitive substring match through Like with
                                                    ' a * on each side, e.g. invoice number r-7 matches
                                                    ' any label containing R-7; characters such as ? or
                                                    ' # in the number act as Like pattern characters.
                                                    If drDoc("Label").ToString.ToLower Like "*" & rechnungsnr.ToLower & "*" Then
                                                        'Rechnung in Vorbuchungsinfo übertragen!
                                                        ds.ExcecuteNonQuery("UPDATE T_RV_Rechnungen set Rechnungstext=@text where AutoID = @id", ds.GetNewParameter("@id", newid), ds.GetNewParameter("@text", drDoc("Label").ToString))

                                                        ' The matched document is copied under the invoice
                                                        ' id; since the text update above runs once per
                                                        ' match, the invoice keeps the label of the last
                                                        ' matching document.
                                                        Dim doc As Document = DocumentHelper.LoadDocument(CInt(drDoc("ID")), ds)
                                                        doc.Id = 0
                                                        doc.Key = CStr(newid)
                                                        doc.Category = 2060 ' --> Vorbuchungsinfo
                                                        doc.Word = 10
                                                        doc.SourceFile = doc.DestFile
                                                        FMDocuments.InsertDocument(ds, doc, 0, Nothing)
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If

                                    ' Flagged answered for any row with a positive AtvId, even
                                    ' when no order was found; rows with an AtvId of 0 or less are
                                    ' fetched again on each run.
                                    FMAuftragsverwaltung.UpdateAtvMailSendIsAnswered(ds, CType(dr("AnswerId"), Guid), True)
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Without a workflow host the exception is not reported, but the activity still
                ' returns Faulting.
                If Not wi Is Nothing Then
                    CreateErrorEvent(ds, ex, wi.EventSenderId, wi.Bereich, wi.SubBereich)
                End If
                ' Changes already saved for earlier rows are not undone by this method.
                Return ActivityExecutionStatus.Faulting
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class

''' <summary>
''' Applies the completion data of one ticket, chosen by TicketID, to its order; unlike the polling
''' activity it imports no attached documents and writes only the number, the amounts and fixed
''' values to the invoice row.
''' </summary>
<Serializable()>
Public Class ATV_Rueckmeldung
    Inherits Activity

#Region "Log4Net Init"
    <NonSerialized()> Friend Log As ILog
#End Region

    ''' <summary>
    ''' Parsed with CInt in LoadTicket, so it must hold an integer.
    ''' </summary>
    Public Shared Shadows TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(String), GetType(ATV_Rueckmeldung))
    Public Shared Shadows AuftragStatusProperty As DependencyProperty = DependencyProperty.Register("AuftragStatus", GetType(Integer), GetType(ATV_Rueckmeldung))

    Public Property TicketID() As String
        Get
            Return CStr(GetValue(TicketIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TicketIDProperty, value)
        End Set
    End Property

    Public Property AuftragStatus() As Integer
        Get
            Return CInt(GetValue(AuftragStatusProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(AuftragStatusProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs the same order, position and invoice steps as the polling activity, driven by the
    ''' single row from LoadTicket; no row, or an atvid of 0 or less, leaves everything unchanged.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim dc As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not dc Is Nothing Then
            Dim ds As TORTERIODataSource = dc.GetOrCreateDatasource("FM")
            Dim wi As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            Try
                Dim dr As DataRow = LoadTicket(ds)
                If Not dr Is Nothing Then
                    Dim beschr As String = String.Empty
                    Dim durchfuehrung As String = String.Empty
                    Dim kosten As String = String.Empty
                    Dim rechnungsnr As String = String.Empty
                    Dim atvid As Integer
                    ' Column names come from the query and from the ticket's XML elements, so each
                    ' field is read only when present; a value from the XML arrives as text and is
                    ' converted here.
                    If dr.Table.Columns.Contains("atvid") Then atvid = CType(dr("atvid"), Integer)
                    If dr.Table.Columns.Contains("beschr") Then beschr = dr("beschr").ToString
                    If dr.Table.Columns.Contains("durchfuehrung") Then durchfuehrung = dr("durchfuehrung").ToString
                    If dr.Table.Columns.Contains("kosten") Then kosten = dr("kosten").ToString
                    If dr.Table.Columns.Contains("rechnungsnr") Then rechnungsnr = dr("rechnungsnr").ToString

                    If atvid > 0 Then
                        Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, atvid)

                        If Not auftrag Is Nothing Then
                            auftrag("StatusNum") = AuftragStatus
                            auftrag("StatusBem") = FMAuftragsverwaltung.GetStatusByNum(ds, AuftragStatus)
                            If beschr <> String.Empty Then auftrag("TechBemerkung") = beschr
                            ' Unlike the polling activity, the date text is passed on without
                            ' padding to 14 characters.
                            If durchfuehrung <> String.Empty Then auftrag("Erledigungsdatum") = FMCommon.FromX14Date(durchfuehrung)

                            FMAuftragsverwaltung.SaveAuftrag(ds, auftrag.Row, 0)

                            Dim kostenit As Double = 0
                            If kosten <> String.Empty Then
                                Double.TryParse(kosten, kostenit)
                            End If

                            Dim dtPos As DataTable = FMAuftragsverwaltung.GetPositions(ds, CStr(atvid))
                            Dim posid As Integer = 0
                            If Not dtPos Is Nothing AndAlso dtPos.Rows.Count > 0 Then
                                Dim drPos As DataRow = dtPos.Rows(0)

                                drPos("Kosten") = kostenit
                                drPos("IAntrag") = True

                                FMAuftragsverwaltung.SaveAuftrag(ds, drPos, 0)
                                posid = CInt(drPos("ID"))
                            End If

                            If rechnungsnr <> String.Empty Then
                                ' No firm, site, booking number or invoice type is written here;
                                ' gross is again net times 1.2.
                                Dim sqlInsert = "INSERT INTO T_RV_Rechnungen (Rechnungsnr,Nettobetrag,Mwst,Bruttobetrag,CRDAT,CRUID,CHDAT,CHUID,VorbuchNrJahr) VALUES (@nr,@netto,20,@brutto,GETDATE(),0,GETDATE(),0,DATEPART(YEAR,GETDATE()))"
                                ds.ExcecuteNonQuery(sqlInsert, ds.GetNewParameter("@nr", rechnungsnr), ds.GetNewParameter("@netto", kostenit), ds.GetNewParameter("@brutto", kostenit * 1.2))
                                ' Val turns an empty result into 0, which skips the position link
                                ' below.
                                Dim newid As Integer = CInt(Val(Convert.ToString(ds.GetValue("SELECT MAX(AutoID) AS AutoID FROM T_RV_Rechnungen WHERE Rechnungsnr = @nr", ds.GetNewParameter("@nr", rechnungsnr)))))

                                'Rechnung mit ATV Position verknuepfen
                                If posid > 0 AndAlso newid > 0 Then
                                    ds.ExcecuteNonQuery("insert into ATV_Pos_Rechnung(posid,Rechnungsid) values (" & posid & "," & newid & ")")
                                End If

                                Dim dtDocs As DataTable = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.AuftragsNr, CStr(auftrag("Auftragsnummer")))
                                If Not dtDocs Is Nothing AndAlso dtDocs.Rows.Count > 0 Then
                                    For Each drDoc As DataRow In dtDocs.Rows
                                        ' Matching documents are copied under the invoice id; this
                                        ' variant does not set the invoice text.
                                        If drDoc("Label").ToString.ToLower Like "*" & rechnungsnr.ToLower & "*" Then
                                            'Rechnung in Vorbuchungsinfo übertragen!
                                            Dim doc As Document = DocumentHelper.LoadDocument(CInt(drDoc("ID")), ds)
                                            doc.Id = 0
                                            doc.Key = CStr(newid)
                                            doc.Category = 2060 ' --> Vorbuchungsinfo
                                            doc.Word = 10
                                            doc.SourceFile = doc.DestFile
                                            FMDocuments.InsertDocument(ds, doc, 0, Nothing)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                If Not wi Is Nothing Then
                    CreateErrorEvent(ds, ex, wi.EventSenderId, wi.Bereich, wi.SubBereich)
                End If
                Return ActivityExecutionStatus.Faulting
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Builds one flat row for the ticket: every query column except Ticket keeps its type and
    ''' value, and each child element of the Ticket XML becomes a text column. Returns Nothing
    ''' unless the query yields exactly one row.
    ''' </summary>
    Private Function LoadTicket(ds As TORTERIODataSource) As DataRow
        Dim dtCust As New DataTable
        ' CInt throws for a non-numeric TicketID, which Execute turns into a Faulting result.
        Dim dt As DataTable = FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, CInt(TicketID))
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            Dim stype As String
            Dim isguid As Boolean
            If Not dr.Table.Columns.Contains("TYPE_UID") Then
                isguid = False
                stype = dr("TYPE_ID").ToString
            Else
                isguid = True
                stype = dr("TYPE_UID").ToString
            End If
            Dim cdic = New List(Of String)
            For Each c As DataColumn In dt.Columns
                ' The raw XML column is left out; its contents are spread into separate columns
                ' below.
                If c.ColumnName <> "Ticket" Then
                    dtCust.Columns.Add(c.ColumnName, c.DataType)
                    cdic.Add(c.ColumnName)
                End If
            Next

            Dim el As XElement = XElement.Parse(CStr(dr("Ticket")))

            For Each x As XElement In el.Elements
                ' An element whose name matches a query column gets no column of its own, so the
                ' query value wins over the XML value.
                If Not dtCust.Columns.Contains(x.Name.LocalName) Then
                    dtCust.Columns.Add(x.Name.LocalName)
                End If
            Next
            Dim drNew As DataRow = dtCust.NewRow
            el = XElement.Parse(CStr(dr("Ticket")))
            For Each c As DataColumn In dtCust.Columns
                If cdic.Contains(c.ColumnName) Then
                    drNew(c.ColumnName) = dr(c.ColumnName)
                Else
                    ' When an element name repeats, only the first element's value is used.
                    drNew(c.ColumnName) = If(Not el.Element(c.ColumnName) Is Nothing, el.Element(c.ColumnName).Value, String.Empty)
                End If
            Next
            dtCust.Rows.Add(drNew)
            dtCust.AcceptChanges()
            ' The row was just added, so this always returns it; AcceptChanges leaves it in the
            ' Unchanged state.
            Return If(dtCust.Rows.Count > 0, dtCust.Rows(0), Nothing)
        End If
        Return Nothing
    End Function
End Class
