Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.Localization
Imports TORTERIO.BLL.Report
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure
''' <summary>
''' Runs as a Windows Workflow activity that reads the current workflow event and uses the event's
''' SubBereich to pick one of three jobs. "vertragspruefung" processes orders in status 220 in four
''' categories, in this order: existing contracts, insurance, operating costs and Auflagen.
''' Depending on the category, it sends checklist mails, writes price history, copies documents or
''' updates validity dates, and then advances each order's status. "bearbeitererinnerung" mails each
''' responsible person an HTML table of their open contracts. "vertragpostgbm" mails one combined
''' table to EmailTo. Exceptions inside the branch are reported as an error event.
''' </summary>
<Serializable>
Public Class SendPMDocCheckList
	Inherits Activity
	''' <summary>
	''' These category numbers are matched against ATV_Auftrag.Kategorie, and each one selects the
	''' orders for one step of the "vertragspruefung" branch. Category 200 is also the contract
	''' filter in both reminder queries.
	''' </summary>
	Private Const AtvKatBestandsvertrag As Integer = 200
	Private Const AtvKatBetriebskosten As Integer = 201
	Private Const AtvKatVersicherung As Integer = 202
	Private Const AtvKatAuflage As Integer = 203
	Private Const PreisTypNormal As String = "77EBD3C9-7ACE-4D2D-873A-0871FB395024" 'normaler Preis

	''' <summary>
	''' The registered dependency properties let the workflow host or designer bind these values.
	''' EmailTo receives the checklist, Auflagen and post-GBM mails, and it defaults to an empty
	''' string.
	''' </summary>
	Public Shared EmailToProperty As System.Workflow.ComponentModel.DependencyProperty = DependencyProperty.Register("EmailTo", GetType(System.String), GetType(SendPMDocCheckList), New PropertyMetadata(""))
	''' <summary>
	''' The default is a relative path to the Word template that Bestandsvertrag fills with the
	''' order data.
	''' </summary>
	Public Shared TemplatePathProperty As DependencyProperty = DependencyProperty.Register("TemplatePath", GetType(System.String), GetType(SendPMDocCheckList), New PropertyMetadata("ReportTemplates/PMDoc_Checklist.dotx"))
	''' <summary>
	''' Bestandsvertrag uses this subject with the contract name appended, and Auflagen uses it
	''' unchanged. The two reminder branches use fixed German subjects instead.
	''' </summary>
	Public Shared SubjectProperty As DependencyProperty = DependencyProperty.Register("Subject", GetType(System.String), GetType(SendPMDocCheckList), New PropertyMetadata(""))
	''' <summary>
	''' BereichID defaults to 5 and filters GetAuftraege in the four contract-check steps. The
	''' reminder queries write Bereich=5 directly into their SQL, so changing this property does not
	''' affect them.
	''' </summary>
	Public Shared BereichIDProperty As DependencyProperty = DependencyProperty.Register("BereichID", GetType(System.Int32), GetType(SendPMDocCheckList), New PropertyMetadata(5))


	''' <summary>
	''' Each property reads and writes through its registered DependencyProperty, so values set by
	''' binding and values set in code share one store.
	''' </summary>
	Public Property EmailTo() As String
		Get
			Return CType(MyBase.GetValue(SendPMDocCheckList.EmailToProperty), String)
		End Get
		Set(value As String)
			MyBase.SetValue(SendPMDocCheckList.EmailToProperty, value)
		End Set
	End Property
	Public Property TemplatePath() As String
		Get
			Return CType(MyBase.GetValue(SendPMDocCheckList.TemplatePathProperty), String)
		End Get
		Set(value As String)
			MyBase.SetValue(SendPMDocCheckList.TemplatePathProperty, value)
		End Set
	End Property
	Public Property [Subject]() As String
		Get
			Return CType(MyBase.GetValue(SendPMDocCheckList.SubjectProperty), String)
		End Get
		Set(value As String)
			MyBase.SetValue(SendPMDocCheckList.SubjectProperty, value)
		End Set
	End Property
	Public Property BereichID() As Integer
		Get
			Return CType(MyBase.GetValue(SendPMDocCheckList.BereichIDProperty), Integer)
		End Get
		Set(value As Integer)
			MyBase.SetValue(SendPMDocCheckList.BereichIDProperty, value)
		End Set
	End Property

	''' <summary>
	''' Works only against the "FM" data source obtained from DefaultConfigurationService.
	''' SubBereich is taken from the event row, not from the workflow object.
	''' </summary>
	Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
		Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
		' Without the configuration service the whole body is skipped and the activity closes
		' without doing anything.
		If configService IsNot Nothing Then
			Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
			Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
			Dim param As String = String.Empty
			If workflow IsNot Nothing Then
				param = CStr(WorkflowHelper.GetParamFromWorkflow(workflow))
			End If
			' The event row supplies the ID and WFId stored with every inserted mail, and its
			' SubBereich selects the branch.
			Dim drevent As DataRow = PMClient.GetEventRow(ds, workflow.EventId)
			' When autosend is False, mails are only inserted and UpdateMailSend is never called
			' for them.
			Dim autosend As Boolean = PMClient.AutoSend(ds, workflow.Bereich, workflow.SubBereich)
			' Lowercasing makes the branch comparisons below case-insensitive. A DBNull SubBereich
			' becomes "" and matches no branch, so nothing is done.
			Dim subbereich As String = drevent("SubBereich").ToString.ToLower
			' These settings default to "". CInt(smptport) is evaluated later inside the Try, so
			' an empty or non-numeric port throws there and is reported through CreateErrorEvent.
			Dim smptServer As String = WorkflowHelper.GetAppSetting("SMTPServer", "")
			Dim smptport As String = WorkflowHelper.GetAppSetting("SMTPPort", "")
			' The CC address is used only by the Bestandsvertrag and Auflagen mails. Reminder
			' mails pass an empty CC.
			Dim emailcc As String = WorkflowHelper.GetAppSetting("MailCC", "")
			Dim emailbcc As String = WorkflowHelper.GetAppSetting("MailBCC", "")

			' The resource manager is initialised with Austrian German before any template or mail
			' work runs.
			TORTERIOResourceManager.Initialize(ds, "de-AT", Nothing)

			' An exception stops the rest of the branch. Orders already saved and mails already
			' inserted stay as their calls wrote them, because this method only reports the
			' failure.
			Try
				' Each step selects only its own category in status 220, so the steps never handle
				' the same order. A failure in an earlier step skips all later ones.
				If subbereich = "vertragspruefung" Then
					Bestandsvertrag(ds, drevent, workflow, smptServer, smptport, emailcc, emailbcc, autosend)
					VersicherungAuftraege(ds)
					Betriebskosten(ds)
					Auflagen(ds, drevent, workflow, smptServer, smptport, emailcc, emailbcc, autosend)
				ElseIf subbereich = "bearbeitererinnerung" Then
					' The query returns one row per order and per personnel number, so an order
					' with several editors appears once for each of them.
					Dim datatable As DataTable = SelectListForBearbeiter(ds)

					' When no open contracts are found, no reminder mail is created.
					If datatable.Rows.Count > 0 Then
						Dim subject As String = "Erinnerung für Jahrescheckliste - Offene Bestandsverträge (zuständige Person in der Fachabteilung)"
						' The EMail lookup finds the query's Email column because DataRow column
						' lookup falls back to a case-insensitive match. Rows with no matching
						' employee have a DBNull email, which becomes "", so they form one group
						' with an empty recipient.
						Dim tablebyMail = datatable.Rows.Cast(Of DataRow).GroupBy(Function(row As DataRow) row("EMail").ToString(), Function(email As String, c As IEnumerable(Of DataRow)) New With {Key .email = email, Key .group = c})

						' Each Name must be a column returned by the query. A column with LinkText
						' renders the cell value as the href of an anchor.
						Dim columns As HtmlColumn() = {
							New HtmlColumn With {.Name = "Wirtschaftskoerper", .Header = "Wirtschaftskoerper"},
							New HtmlColumn With {.Name = "Kurztitel", .Header = "Vertrag"},
							New HtmlColumn With {.Name = "Link", .Header = "Link", .LinkText = "Vertrag anzeigen"}}

						' One mail is sent per distinct address, containing only that person's
						' rows. For example, an order whose Bearbeiter is "0012345;0067890"
						' appears in both people's mails.
						For Each d In tablebyMail
							Dim text As String = DataTableToHTMLTable(d.group, columns)
							' The VertragsPruefungFaellig.htm template receives the HTML table
							' through the "text" mail parameter.
							Dim mailid As Integer = FMCommon.InsertMail(ds, CInt(drevent("ID")), workflow.EventId, drevent("WFId").ToString, d.email, "", emailbcc, String.Empty, "", subject, "VertragsPruefungFaellig.htm", smptServer, CInt(smptport), False)
							FMCommon.InsertMailParam(ds, mailid, "text", text)
							If autosend Then FMCommon.UpdateMailSend(ds, mailid, autosend)
						Next
					End If
				ElseIf subbereich = "vertragpostgbm" Then
					' There is no row-count check here, so an empty result still produces a mail
					' to EmailTo with a table that has only its header row.
					Dim datatable As DataTable = SelectListForPostGBM(ds)

					Dim columns As HtmlColumn() = {
						New HtmlColumn With {.Name = "Bearbeiter", .Header = "Bearbeiter"},
							New HtmlColumn With {.Name = "Wirtschaftskoerper", .Header = "Wirtschaftskoerper"},
						New HtmlColumn With {.Name = "Kurztitel", .Header = "Vertrag"},
						New HtmlColumn With {.Name = "Link", .Header = "Link", .LinkText = "Vertrag anzeigen"}}

					' The rows are copied into a list because DataTableToHTMLTable takes
					' IEnumerable(Of DataRow), and DataRowCollection is not generic.
					Dim dattab As New List(Of DataRow)
					For Each dr As DataRow In datatable.Rows()
						dattab.Add(dr)
					Next

					Dim text As String = DataTableToHTMLTable(dattab, columns)
					Dim subject As String = "Erinnerung für Jahrescheckliste - Offene Bestandsverträge"
					Dim mailid As Integer = FMCommon.InsertMail(ds, CInt(drevent("ID")), workflow.EventId, drevent("WFId").ToString, EmailTo, "", emailbcc, String.Empty, "", subject, "VertragsPruefungFaellig.htm", smptServer, CInt(smptport), False)
					FMCommon.InsertMailParam(ds, mailid, "text", text)
					If autosend Then FMCommon.UpdateMailSend(ds, mailid, autosend)
				End If
			Catch ex As Exception
				' An error event can be raised only when a workflow was resolved, because its
				' sender and area identify the event.
				If workflow IsNot Nothing Then
					PMClient.CreateErrorEvent(ds, ex, workflow.EventSenderId, workflow.Bereich, workflow.SubBereich)
				End If
			End Try
		End If
		' This is reached both after success and after a caught failure, and in both cases the
		' activity reports itself as finished.
		Return ActivityExecutionStatus.Closed
	End Function

	''' <summary>
	''' Lists open, top-level existing contracts in area 5 (not in a closed state and not status 70)
	''' with one row per assigned person. The result is sorted by personnel number, so each person's
	''' rows are contiguous.
	''' </summary>
	Private Function SelectListForBearbeiter(ds As TORTERIODataSource) As DataTable
		Dim sql As String = "select pnrs.PNR,erw.Email,lieg.Wirtschaftskoerper,a.Kurztitel," + vbCrLf
		' The link is built from the lowercased order id.
		sql = sql + "'https://portal.example/rkv_view_web#/auftrag/details/?auftragid=' + lower(a.id) as Link" + vbCrLf
		sql = sql + "from ATV_Auftrag a" + vbCrLf
		sql = sql + "left join ATV_Status stat on a.StatusNum=stat.StatusNum" + vbCrLf
		sql = sql + "left join ATV_Auftrag_Zuw zuw on zuw.AuftragID=a.id and zuw.[KEY]='PM_DOC_ID'" + vbCrLf
		' The stored PM_DOC_ID value is compared with the lowercased AutoID.
		sql = sql + "left join T_PM_DOC doc on zuw.[VALUE] = lower(doc.AutoID)" + vbCrLf
		' The first six characters of RKVID identify the property. Because of the left join, a
		' missing match leaves Wirtschaftskoerper empty in the mail.
		sql = sql + "left join T_LIEGENSCHAFT lieg on left(doc.RKVID,6)=lieg.LIEGID" + vbCrLf
		' spSplitString turns the semicolon-separated Bearbeiter list into one row per personnel
		' number.
		sql = sql + "cross apply dbo.spSplitString(a.Bearbeiter,';') pnrs" + vbCrLf
		' Employee ids are left-padded to seven digits for the join. For example, id "12345"
		' becomes "0012345".
		sql = sql + "left join T_telvz_vwMitarbeiterErw erw on right('0000000' + erw.id,7)=pnrs.pnr" + vbCrLf
		sql = sql + "where a.Bereich=5 and a.ParentID is null and a.Kategorie=" + AtvKatBestandsvertrag.ToString + " and isnull(stat.ClosedState ,0) = 0 and a.StatusNum <> 70" + vbCrLf
		' Empty fragments, such as those produced by a trailing semicolon, are excluded.
		sql = sql + "and pnrs.pnr <> ''" + vbCrLf
		sql = sql + "order by pnrs.PNR,lieg.Wirtschaftskoerper, a.Kurztitel" + vbCrLf
		Return ds.RunQuery(sql)
	End Function

	''' <summary>
	''' Uses the same contract filter as SelectListForBearbeiter but returns one row per order.
	''' PnrsToNames turns the whole Bearbeiter list into a single names column, which is also the
	''' primary sort key.
	''' </summary>
	Private Function SelectListForPostGBM(ds As TORTERIODataSource) As DataTable
		Dim sql As String = "select dbo.PnrsToNames(a.Bearbeiter,';',',','') as Bearbeiter,lieg.Wirtschaftskoerper,a.Kurztitel,stat.StatusText," + vbCrLf
		sql = sql + " 'https://portal.example/rkv_view_web#/auftrag/details/?auftragid=' + lower(a.id) as Link" + vbCrLf
		sql = sql + "from ATV_Auftrag a" + vbCrLf
		sql = sql + "left join ATV_Status stat On a.StatusNum=stat.StatusNum" + vbCrLf
		sql = sql + "left join ATV_Auftrag_Zuw zuw on zuw.AuftragID=a.id and zuw.[KEY]='PM_DOC_ID'" + vbCrLf
		sql = sql + "left join T_PM_DOC doc On zuw.[VALUE] = lower(doc.AutoID)" + vbCrLf
		sql = sql + "left join T_LIEGENSCHAFT lieg on left(doc.RKVID,6)=lieg.LIEGID" + vbCrLf
		sql = sql + "where a.Bereich=5 And a.ParentID Is null and a.Kategorie=" + AtvKatBestandsvertrag.ToString() + " And isnull(stat.ClosedState ,0) = 0 And a.StatusNum <> 70" + vbCrLf
		sql = sql + "order by dbo.PnrsToNames(a.Bearbeiter,';',',',''), lieg.Wirtschaftskoerper, a.Kurztitel" + vbCrLf
		Return ds.RunQuery(sql)
	End Function

	''' <summary>
	''' Builds a table with inline styles: one header row from each column's Header, then one row
	''' per data row with cells in column order. Cell values are appended as their ToString text.
	''' </summary>
	Private Function DataTableToHTMLTable(rows As IEnumerable(Of DataRow), columns As IEnumerable(Of HtmlColumn)) As String
		Dim sb As New StringBuilder()
		Dim strTable As String = "<table style=""text-align:left; border:0px; border-collapse: collapse;font-family: Calibri;font-size: 10pt;"">" & vbCrLf
		Dim strEndTable As String = "</table>"
		Dim strRow As String = "<tr style=""padding: 5px; text-align:left; border:0px;"">"
		Dim strEndRow As String = "</tr>"
		Dim strHeadColumn As String = "<th style=""padding: 5px;vertical-align:top; text-align:left; border:0px;font-weight: bold;"">"
		Dim strEndHeadColumn As String = "</th>"
		Dim strColumn As String = "<td style=""padding: 5px; text-align:left; vertical-align: top; border:0px;font-weight: normal;"">"
		Dim strEndColumn As String = "</td>"
		Dim strLink As String = "<a href=""@link"">@text</a></td>"

		sb.Append(strTable)
		sb.Append(strRow)
		For Each column As HtmlColumn In columns
			sb.Append(strHeadColumn)
			sb.Append(column.Header)
			sb.Append(strEndHeadColumn)
		Next
		sb.Append(strEndRow)

		For Each row As DataRow In rows
			sb.Append(strRow)
			For Each column As HtmlColumn In columns
				sb.Append(strColumn)
				' In VB a Nothing string equals String.Empty, so columns created without LinkText
				' render as plain text.
				If Not column.LinkText = String.Empty Then
					' @text is replaced before @link, with the row's value for that column as the
					' href. A column name missing from the row throws ArgumentException.
					sb.Append(strLink.Replace("@text", column.LinkText).Replace("@link", row(column.Name).ToString))
				Else
					sb.Append(row(column.Name).ToString)
				End If
				sb.Append(strEndColumn)
			Next
			sb.Append(strEndRow)
		Next

		sb.Append(strEndTable)
		Return sb.ToString()
	End Function

	''' <summary>
	''' Describes one output column: Name is the DataRow column to read, Header is the header text,
	''' and a non-empty LinkText turns the cell into a link.
	''' </summary>
	Private Class HtmlColumn
		Public Property Name As String
		Public Property Header As String
		Public Property LinkText As String
	End Class

	''' <summary>
	''' Handles existing contracts in status 220. Orders that need a checklist get a Word document
	''' mail with the related documents attached and move to status 230. All other orders still at
	''' 220 move to status 240.
	''' </summary>
	Private Sub Bestandsvertrag(ds As TORTERIODataSource,
											ByVal drevent As DataRow,
										ByVal workflow As IBaseWorkflowActivity,
										ByVal smptServer As String,
										ByVal smptport As String,
										ByVal emailcc As String,
										ByVal emailbcc As String,
										ByVal autosend As Boolean)
		Dim datatable As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, BereichID, False, "StatusNum = 220 AND Kategorie=" + AtvKatBestandsvertrag.ToString, False, -1, False, False, 0)

		If (datatable.Rows.Count > 0) Then
			For Each dr As DataRow In datatable.Rows()
				'alte Daten abfangen
				If (IsDBNull(dr("InterneVerrechnung"))) Then
					dr("InterneVerrechnung") = False
				End If
				If (IsDBNull(dr("FolgeAuftrag"))) Then
					dr("FolgeAuftrag") = False
				End If
				If (IsDBNull(dr("Vertragsleistung"))) Then
					dr("Vertragsleistung") = False
				End If
				' A checklist is needed when there is a technical remark, internal billing is set,
				' or either FolgeAuftrag or Vertragsleistung is False. For example, an empty
				' remark with flags False/True/True skips the mail, and the order goes straight to
				' 240.
				If dr("TechBemerkung").ToString <> String.Empty OrElse dr("InterneVerrechnung") OrElse Not dr("FolgeAuftrag") OrElse Not dr("Vertragsleistung") Then
					' A mail is produced only if the DataSet contains an "Aufträge" table with
					' exactly one row. Otherwise the order keeps status 220 and is moved to 240
					' below.
					Using atvuniversalset As DataSet = FMAuftragsverwaltung.GetAtvUniverse(ds, dr("ID"), True)
						If (Not atvuniversalset Is Nothing) Then
							If (atvuniversalset.Tables.Count > 0) AndAlso atvuniversalset.Tables.Contains("Aufträge") Then
								Dim dtAtv = atvuniversalset.Tables("Aufträge")
								Dim dataRowAtv As DataRow = Nothing

								If dtAtv.Rows.Count = 1 Then
									dataRowAtv = dtAtv.Rows(0)
									' The strong and break tags are removed so that the remark
									' splits into plain lines.
									dataRowAtv("atv_txt_Bemerkung") = dataRowAtv("atv_txt_Bemerkung").ToString.Replace("<strong>", "").Replace("</strong>", "").Replace("<br/>", "")

									If dataRowAtv("atv_txt_Bemerkung").ToString <> String.Empty Then
										Dim dttTemp = New DataTable
										dttTemp.Columns.Add("Beschreibung").Caption = ""
										dttTemp.Columns.Add("Text").Caption = ""
										' The acknowledgement row shows the last editor and the
										' date of the change. CDate throws if AenderungsDatum is
										' DBNull.
										Dim user As String = dataRowAtv("atv_txt_AenderungsBenutzer").ToString + " (" + CDate(dataRowAtv("atv_dat_AenderungsDatum")).ToString("dd.MM.yyyy") + ")"
										dttTemp.Rows.Add("Quittierung Jahrescheckliste", user)
										' Splitting on the CR and LF characters with
										' RemoveEmptyEntries means a CRLF pair produces no blank
										' entries.
										Dim rows As String() = dataRowAtv("atv_txt_Bemerkung").ToString.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

										For i = 0 To rows.Length - 1
											Dim row As String = rows(i)
											' Each line is split at its first colon only. For
											' example, "Status: offen: geprüft" gives "Status" and
											' "offen: geprüft". Lines without a colon go into the
											' Text column with an empty label.
											If row.Contains(":") Then
												Dim _ix As Integer = row.IndexOf(":")
												Dim beschr As String = row.Substring(0, _ix).Trim()
												Dim text As String = row.Substring(_ix + 1, row.Length - _ix - 1).Trim()
												dttTemp.Rows.Add(beschr, text)
											Else
												dttTemp.Rows.Add(String.Empty, row)
											End If
										Next

										' The added DataRow() column lets the Word template render
										' the remark as a table. dttTemp always contains at least
										' the acknowledgement row, so the assignment below is made
										' whenever this point is reached.
										dtAtv.Columns.Add("atv_tab_Bemerkung", GetType(DataRow()))
										If dttTemp.Rows.Count > 0 Then
											dataRowAtv("atv_tab_Bemerkung") = dttTemp.[Select]()
										End If
									End If

									' Removes the text from "Link:" up to and including the CRLF
									' that follows it, or up to the end of the text if no CRLF
									' follows. For example, "A\r\nLink: x\r\nB" has start 3 and
									' end 10, removes 9 characters and leaves "A\r\nB". The table
									' built above still contains the Link line.
									If dataRowAtv("atv_txt_Bemerkung").ToString.Contains("Link:") Then 'Damit Tabelle nicht 2 mal angezeigt wird
										Dim start As Integer = dataRowAtv("atv_txt_Bemerkung").ToString.IndexOf("Link:")
										Dim ende As Integer = dataRowAtv("atv_txt_Bemerkung").ToString.IndexOf(vbCrLf, start)
										Dim wegzubringen As String = If(ende < 0, dataRowAtv("atv_txt_Bemerkung").ToString.Substring(start), dataRowAtv("atv_txt_Bemerkung").ToString.Substring(start, ende - start + 2))
										dataRowAtv("atv_txt_Bemerkung") = dataRowAtv("atv_txt_Bemerkung").ToString.Replace(wegzubringen, "")
									End If

									' The contract name appears in the mail subject and in every
									' attachment file name. An empty result falls back to "Vertrag
									' Auftrag ID - " followed by the order ID.
									Dim sqlgetdocname As String = "SELECT doc.Bezeichnung" & vbCrLf
									sqlgetdocname += "FROM ATV_Auftrag_Zuw zuw" & vbCrLf
									sqlgetdocname += "inner join ATV_Auftrag a on zuw.AuftragId = a.ID" & vbCrLf
									sqlgetdocname += "inner join T_PM_DOC doc on zuw.[VALUE] = doc.AutoID" & vbCrLf
									sqlgetdocname += "WHERE zuw.[KEY] = 'PM_DOC_ID' and zuw.AuftragID =" + dr("ID").ToString
									Dim vertragsbezeichnung As String = CStr(ds.GetValue(sqlgetdocname))
									If vertragsbezeichnung = String.Empty Then
										vertragsbezeichnung = "Vertrag Auftrag ID - " + dr("ID").ToString
									End If

									' Selects category-2001 documents attached to orders under
									' this order. Positions are matched by their lowercased id,
									' and other orders by their order number.
									Dim sql1 As String = "select doc.Name, doc.ID, doc.Ext" + vbCrLf
									sql1 = sql1 + "from Q_Auftrag_Childs atvc" + vbCrLf
									sql1 = sql1 + "inner join ATV_Auftrag a on atvc.ID = a.ID" + vbCrLf
									sql1 = sql1 + "inner join T_DOC_EXT ext On ext.CategoryID=2001 And ext.RKV_ID = Case When atvc.IsPos=1 Then lower(atvc.ID) Else a.Auftragsnummer End" + vbCrLf
									sql1 = sql1 + "inner join ixDoc doc on ext.DocID = doc.ID" + vbCrLf
									sql1 = sql1 + "where GrandParentId In (@atvid)" + vbCrLf

									Dim dt2 As DataTable = ds.RunQuery(sql1, ds.GetNewParameter("@atvid", dataRowAtv("atv_num_id")))

									Using str As New MemoryStream()
										' The template is filled from dtAtv, including the added
										' atv_tab_Bemerkung column, and written into the memory
										' stream that becomes the first attachment.
										Word.NewWordFromTemplate(ds, TemplatePath, str, dtAtv)

										' Each qualifying order gets its own mail, with the
										' subject "<Subject> - <contract name>".
										Dim readmailid As Integer = TORTERIO.BLL.FMCommon.InsertMail(ds, CInt(drevent("ID")), workflow.EventId, drevent("WFId").ToString, EmailTo, emailcc, emailbcc, String.Empty, "", [Subject] + " - " + vertragsbezeichnung, "Auftragsmail.htm", smptServer, CInt(smptport), False)
										TORTERIO.BLL.FMCommon.InsertMailParam(ds, readmailid, "text", String.Empty)
										TORTERIO.BLL.FMCommon.InsertMailAttachment(ds, readmailid, vertragsbezeichnung + ".docx", str.ToArray())

										For Each row As DataRow In dt2.Rows
											Dim ext As String = row("Ext").ToString.ToLower()
											' Image files are skipped. The extension is lowercased
											' first, so "JPG" is skipped as well.
											If (ext = "jpeg" OrElse ext = "jpg" OrElse ext = "png" OrElse ext = "bmp" OrElse ext = "gif") Then Continue For
											Dim doc = Documents.DocumentHelper.OpenDocumentAsStream(CInt(row("ID")), ds, False)
											' Documents that cannot be opened are skipped without
											' aborting the mail.
											If (doc Is Nothing) Then Continue For

											Using str1 As New MemoryStream()
												doc.CopyTo(str1)
												' Attachment names follow the pattern
												' "<contract>__<Name>.<ext>", for example
												' "Mietvertrag__Plan.pdf".
												TORTERIO.BLL.FMCommon.InsertMailAttachment(ds, readmailid, vertragsbezeichnung & "__" & row("Name") & "." & row("ext"), str1.ToArray())
											End Using
										Next
										If autosend Then TORTERIO.BLL.FMCommon.UpdateMailSend(ds, readmailid, autosend)
									End Using
									' Status 230 marks that the checklist was sent. Because 230 is
									' not 220, the check below does not move these orders on to
									' 240.
									dr("StatusNum") = 230
									FMAuftragsverwaltung.SaveAuftrag(ds, dr, CInt(dr("CHUID")))
								End If
							End If
						End If
					End Using
				End If

				' Orders that were not mailed are moved from 220 to 240 here.
				If dr("StatusNum") = 220 Then
					dr("StatusNum") = 240
					FMAuftragsverwaltung.SaveAuftrag(ds, dr, CInt(dr("CHUID")))
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Handles insurance orders in status 220. For each order, it rolls the contract's price
	''' history forward for four insurance price types, copies the order's documents to the contract
	''' and then sets status 240.
	''' </summary>
	Private Sub VersicherungAuftraege(ds As TORTERIODataSource)
		Dim datatable As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, BereichID, False, "StatusNum = 220 AND Kategorie=" + AtvKatVersicherung.ToString, False, -1, False, False, 0)

		If (Not datatable Is Nothing AndAlso datatable.Rows.Count > 0) Then
			For Each dr As DataRow In datatable.Rows
				Dim AuftragID As String = CStr(dr("ID"))
				Dim VertragID As String = ""
				Dim sql2 As String = ""
				' VertragID is the order's linked PM document id. It is used for the document
				' copy; the SQL batch looks it up again for itself.
				VertragID = CStr(ds.GetValue("select top 1 [VALUE] from ATV_Auftrag_Zuw where AuftragID = " + AuftragID + "and [KEY] = 'PM_DOC_ID'"))

				sql2 = sql2 + "declare @PreisTypNormal uniqueidentifier = '77EBD3C9-7ACE-4D2D-873A-0871FB395024' --normaler Preis" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypBetriebskosten uniqueidentifier = 'EC8C0AAC-D671-47A3-B8AF-8D79E59FEE3A' --Betriebskosten " + vbCrLf
				sql2 = sql2 + "Declare @PreisTypVersicherung uniqueidentifier = '5FDBC687-469F-47B3-8250-7557027DEFA4' --Verischerung_Wert" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypVersicherungZugang uniqueidentifier = 'FBEFD9E2-194A-4228-B25A-C91929D7ED1E' --Versicherung Zugang" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypVersicherungAbgang uniqueidentifier = '6ECACD0F-1712-4491-AE08-D7750AC20B50' --Versicherung Abgang" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypVersicherungFlaeche uniqueidentifier = '92BBE4AF-DFD7-4B05-8819-7A388EF4383B' --Versicherung Fläche" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypVersicherungInvestitionsdeckung uniqueidentifier = '4F37D3E0-E334-4F0B-814D-DBCBFF5B42BD' --Versicherung Investitionsdeckung " + vbCrLf

				sql2 = sql2 + "declare @preisVersicherungZugang float" + vbCrLf
				sql2 = sql2 + "declare @VersicherungZugangBemerkung nvarchar(max) " + vbCrLf
				sql2 = sql2 + "declare @VersicherungZugangDatum smalldatetime" + vbCrLf

				sql2 = sql2 + "declare @preisVersicherungAbgang float " + vbCrLf
				sql2 = sql2 + "declare @VersicherungAbgangDatum smalldatetime" + vbCrLf
				sql2 = sql2 + "declare @VersicherungAbgangBemerkung nvarchar(max) " + vbCrLf

				sql2 = sql2 + "declare @preisVersicherungFlaecheNumber float" + vbCrLf
				sql2 = sql2 + "declare @VersicherungFlaecheBemerkung nvarchar(max) " + vbCrLf
				sql2 = sql2 + "declare @VersicherungFlaecheDatum smalldatetime" + vbCrLf

				sql2 = sql2 + "declare @preisVersicherungInvestitionsdeckungNumber float" + vbCrLf
				sql2 = sql2 + "declare @VersicherungInvestitionsdeckungBemerkung nvarchar(max) " + vbCrLf
				sql2 = sql2 + "declare @VersicherungInvestitionsdeckungDatum smalldatetime" + vbCrLf

				sql2 = sql2 + "declare @CHDAT smalldatetime" + vbCrLf
				sql2 = sql2 + "declare @CHUID int" + vbCrLf

				sql2 = sql2 + "declare @VertragID nvarchar(10) = ''" + vbCrLf
				sql2 = sql2 + "declare @DocID nvarchar(10) = ''" + vbCrLf

				sql2 = sql2 + "declare @PreishistorieAutoid nvarchar(10) = ''" + vbCrLf

				sql2 = sql2 + "select top 1 @VertragID = [VALUE] from ATV_Auftrag_Zuw where AuftragID = " + AuftragID + "and [KEY] = 'PM_DOC_ID'" + vbCrLf

				' Insurance values are read from general-purpose ATV_Auftrag columns. Aufwand,
				' anwaltgegner and Meldedatum give the Zugang values; SonstKosten,
				' klagsentscheidungberufung and Erledigungsdatum give Abgang; Reserven,
				' schadensnummer and Wiedervorlagedatum give Fläche; KostenGesch, Dienststelle and
				' GewaehrEnde give Investitionsdeckung.
				sql2 = sql2 + "select top 1 @preisVersicherungZugang = Aufwand, @VersicherungZugangBemerkung = anwaltgegner, @VersicherungZugangDatum = Meldedatum, @preisVersicherungAbgang = SonstKosten, @VersicherungAbgangBemerkung = klagsentscheidungberufung, @VersicherungAbgangDatum = Erledigungsdatum, @preisVersicherungFlaecheNumber = Reserven, @VersicherungFlaecheBemerkung = schadensnummer,@VersicherungFlaecheDatum = Wiedervorlagedatum, @preisVersicherungInvestitionsdeckungNumber = KostenGesch, @VersicherungInvestitionsdeckungBemerkung = Dienststelle, @VersicherungInvestitionsdeckungDatum = GewaehrEnde,  @CHDAT = CHDAT,@CHUID = CHUID from ATV_Auftrag where ID = " + AuftragID + vbCrLf
				' A history row counts as current when PreisVon is not later than now and PreisBis
				' is null or in the future. That row is closed on the day before the new entry's
				' date, and a new row starting on that date is then inserted.
				sql2 = sql2 + "select @PreishistorieAutoid = Autoid from T_PM_VERTRAG_PREISHISTORIE where VertragRefID = @VertragID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is NULL) and PreisTypID = @PreisTypVersicherungAbgang" + vbCrLf
				' If no row is current, the new price is simply inserted.
				sql2 = sql2 + "if (ISNULL(@PreishistorieAutoid,'') <> '')" + vbCrLf
				sql2 = sql2 + "begin" + vbCrLf
				sql2 = sql2 + "update T_PM_VERTRAG_PREISHISTORIE set PreisBis = DATEADD(day, -1, @VersicherungAbgangDatum) where Autoid = @PreishistorieAutoid" + vbCrLf
				sql2 = sql2 + "end" + vbCrLf
				sql2 = sql2 + "insert into T_PM_VERTRAG_PREISHISTORIE(VertragRefID, Preis, PreisVon, CRUID, CRDAT, Anmerkung, PreisTypID) values(@VertragID, @preisVersicherungAbgang, @VersicherungAbgangDatum,@CHUID,@CHDAT,@VersicherungAbgangBemerkung,@PreisTypVersicherungAbgang)" + vbCrLf

				' The variable is reset before each lookup because a SELECT assignment that finds
				' no row leaves it unchanged. Without the reset, the previous type's row would be
				' closed a second time.
				sql2 = sql2 + "set @PreishistorieAutoid = ''" + vbCrLf
				sql2 = sql2 + "select @PreishistorieAutoid = Autoid from T_PM_VERTRAG_PREISHISTORIE where VertragRefID = @VertragID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is NULL) and PreisTypID = @PreisTypVersicherungZugang" + vbCrLf
				sql2 = sql2 + "if (ISNULL(@PreishistorieAutoid,'') <> '')" + vbCrLf
				sql2 = sql2 + "begin" + vbCrLf
				sql2 = sql2 + "update T_PM_VERTRAG_PREISHISTORIE set PreisBis = DATEADD(day, -1, @VersicherungZugangDatum) where Autoid = @PreishistorieAutoid" + vbCrLf
				sql2 = sql2 + "end" + vbCrLf
				sql2 = sql2 + "insert into T_PM_VERTRAG_PREISHISTORIE(VertragRefID, Preis, PreisVon, CRUID, CRDAT, Anmerkung, PreisTypID) values(@VertragID, @preisVersicherungZugang, @VersicherungZugangDatum,@CHUID,@CHDAT,@VersicherungZugangBemerkung,@PreisTypVersicherungZugang)" + vbCrLf

				sql2 = sql2 + "set @PreishistorieAutoid = ''" + vbCrLf
				sql2 = sql2 + "select @PreishistorieAutoid = Autoid from T_PM_VERTRAG_PREISHISTORIE where VertragRefID = @VertragID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is NULL) and PreisTypID = @PreisTypVersicherungFlaeche" + vbCrLf
				sql2 = sql2 + "if (ISNULL(@PreishistorieAutoid,'') <> '')" + vbCrLf
				sql2 = sql2 + "begin" + vbCrLf
				sql2 = sql2 + "update T_PM_VERTRAG_PREISHISTORIE set PreisBis = DATEADD(day, -1, @VersicherungFlaecheDatum) where Autoid = @PreishistorieAutoid" + vbCrLf
				sql2 = sql2 + "end" + vbCrLf
				sql2 = sql2 + "insert into T_PM_VERTRAG_PREISHISTORIE(VertragRefID, Preis, PreisVon, CRUID, CRDAT, Anmerkung, PreisTypID) values(@VertragID, @preisVersicherungFlaecheNumber, @VersicherungFlaecheDatum,@CHUID,@CHDAT,@VersicherungFlaecheBemerkung,@PreisTypVersicherungFlaeche)" + vbCrLf

				sql2 = sql2 + "set @PreishistorieAutoid = ''" + vbCrLf
				sql2 = sql2 + "select @PreishistorieAutoid = Autoid from T_PM_VERTRAG_PREISHISTORIE where VertragRefID = @VertragID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is NULL) and PreisTypID = @PreisTypVersicherungInvestitionsdeckung" + vbCrLf
				sql2 = sql2 + "if (ISNULL(@PreishistorieAutoid,'') <> '')" + vbCrLf
				sql2 = sql2 + "begin" + vbCrLf
				sql2 = sql2 + "update T_PM_VERTRAG_PREISHISTORIE set PreisBis = DATEADD(day, -1, @VersicherungInvestitionsdeckungDatum) where Autoid = @PreishistorieAutoid" + vbCrLf
				sql2 = sql2 + "end" + vbCrLf
				sql2 = sql2 + "insert into T_PM_VERTRAG_PREISHISTORIE(VertragRefID, Preis, PreisVon, CRUID, CRDAT, Anmerkung, PreisTypID) values(@VertragID, @preisVersicherungInvestitionsdeckungNumber, @VersicherungInvestitionsdeckungDatum,@CHUID,@CHDAT,@VersicherungInvestitionsdeckungBemerkung,@PreisTypVersicherungInvestitionsdeckung)" + vbCrLf

				' The whole batch runs as one call, and the document copy follows only after it
				' succeeds.
				ds.ExcecuteNonQuery(sql2)
				' The documents are linked in T_DOC_EXT under category "1352" with WID "1". The
				' insurance category limits which order the copy looks up.
				CopyDocumentsFromAuftragToVertrag(ds, AuftragID, VertragID, AtvKatVersicherung.ToString, "1352", "ProzessDokumente", "1")
				' Rows come from the status-220 filter, so every order that reaches this point
				' moves to 240.
				If (dr("StatusNum") = 220) Then
					dr("StatusNum") = 240
					FMAuftragsverwaltung.SaveAuftrag(ds, dr, CInt(dr("CHUID")))
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Looks up the order number of an order of the given category and duplicates each ixDoc row
	''' filed under that number onto the contract. Each copy gets a T_DOC_EXT link and a copy of its
	''' binary data. If the order is not found, or has no order number, nothing is copied.
	''' </summary>
	Private Sub CopyDocumentsFromAuftragToVertrag(ds As TORTERIODataSource, Auftragid As String, vertragid As String, kategorie As String, doc_cat As String, doc_cat_Value As String, doc_wid As String)
		Dim sql As String = ""
		sql = sql + "declare @Auftragsnummer nvarchar(20) = ''" + vbCrLf
		' The new document is found by this fixed category, while the copied row's Categories come
		' from doc_cat_Value. Both callers pass "ProzessDokumente", so the two values agree.
		sql = sql + "declare @DocCategorieVersicherung nvarchar(20) = 'ProzessDokumente'" + vbCrLf
		sql = sql + "select @Auftragsnummer = auftragsnummer from ATV_Auftrag where ID = " + Auftragid + " and Kategorie = '" + kategorie + "'" + vbCrLf
		sql = sql + "declare @ixDoctemp table (docid nvarchar(100))" + vbCrLf
		sql = sql + "if ISNULL(@Auftragsnummer,'') <> ''" + vbCrLf
		sql = sql + "begin" + vbCrLf
		sql = sql + "insert into @ixDoctemp select id from ixDoc where RKVID = @Auftragsnummer" + vbCrLf
		' Each pass copies one document and then deletes it from the temporary table, so the loop
		' ends once every document has been handled.
		sql = sql + "while exists (select * from @ixDoctemp)" + vbCrLf
		sql = sql + "begin" + vbCrLf
		sql = sql + "declare @docidtemp nvarchar(100)  = ''" + vbCrLf
		sql = sql + "declare @newdocid nvarchar(100) = ''" + vbCrLf
		sql = sql + "select top 1 @docidtemp = docid from @ixDoctemp" + vbCrLf
		sql = sql + "insert into ixdoc (ObjId, RKV, RKVID, NAME, Label, Path, Ext, Type, Words, Categories, Uid, ContextId, HID, CRUID, CRDAT, KEY_TYPE, KEY_VALUE)" + vbCrLf
		sql = sql + "select [ObjId], RKV, '" + vertragid + "', [Name], [Label], [Path], [ext], [Type], [Words], '" + doc_cat_Value + "',[uid],contextid,HID,cruid,crdat,key_type,key_value " + vbCrLf
		sql = sql + "from ixdoc where id = @docidtemp" + vbCrLf
		' The highest id in the category is taken to be the copy that was just inserted, and that
		' id is used for the link and binary rows.
		sql = sql + "select top 1 @newdocid = id from ixDoc where categories = @DocCategorieVersicherung order by id desc " + vbCrLf
		sql = sql + "insert into T_DOC_EXT(CategoryID, WID, RKV_ID, DocID, Bezeichnung) values('" + doc_cat + "', '" + doc_wid + "', '" + vertragid + "', @newdocid, NULL)" + vbCrLf
		sql = sql + "insert into T_DOC_BIN (DocId, DocumentData,Thumbnail, FileCreatedDate, FileChangedDate, BinaryFormat)" + vbCrLf
		sql = sql + "Select @newdocid, DocumentData, Thumbnail, FileCreatedDate, FileChangedDate, BinaryFormat from T_DOC_BIN where DocId = @docidtemp" + vbCrLf
		sql = sql + "delete from @ixDoctemp where docid = @docidtemp" + vbCrLf
		sql = sql + "end" + vbCrLf
		sql = sql + "end" + vbCrLf
		ds.ExcecuteNonQuery(sql)
	End Sub

	''' <summary>
	''' Handles operating-cost orders in status 220. It closes the current operating-cost price row,
	''' inserts a new one, copies the documents under category "1351" and sets status 240.
	''' </summary>
	Private Sub Betriebskosten(ds As TORTERIODataSource)

		Dim datatable As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, BereichID, False, "StatusNum = 220 AND Kategorie=" + AtvKatBetriebskosten.ToString, False, -1, False, False, 0)

		If (Not datatable Is Nothing AndAlso datatable.Rows.Count > 0) Then
			For Each dr As DataRow In datatable.Rows

				Dim AuftragID As String = CStr(dr("ID"))
				Dim VertragID As String = ""
				Dim sql2 As String = ""
				VertragID = CStr(ds.GetValue("select top 1 [VALUE] from ATV_Auftrag_Zuw where AuftragID = " + AuftragID + "and [KEY] = 'PM_DOC_ID'"))

				sql2 = sql2 + "declare @VertragID nvarchar(10) = ''" + vbCrLf
				sql2 = sql2 + "Declare @PreisTypBetriebskosten uniqueidentifier = 'EC8C0AAC-D671-47A3-B8AF-8D79E59FEE3A' --Betriebskosten " + vbCrLf
				sql2 = sql2 + "select top 1 @VertragID = [VALUE] from ATV_Auftrag_Zuw where AuftragID = '" + AuftragID + "' and [KEY] = 'PM_DOC_ID'" + vbCrLf
				sql2 = sql2 + "declare @preisBetriebNumber float" + vbCrLf
				sql2 = sql2 + "declare @preisBetriebBemerkung nvarchar(max) " + vbCrLf
				sql2 = sql2 + "declare @preisBetriebDatum smalldatetime" + vbCrLf
				sql2 = sql2 + "Declare @CHDAT smalldatetime" + vbCrLf
				sql2 = sql2 + "Declare @CHUID int" + vbCr
				' Zahlung gives the price, klagsentscheidung the remark and gendat the start date
				' of the new history row.
				sql2 = sql2 + "select top 1 @preisBetriebNumber = Zahlung, @preisBetriebBemerkung = klagsentscheidung, @preisBetriebDatum = gendat, @CHDAT = CHDAT, @CHUID = CHUID from ATV_Auftrag where ID = ' " + AuftragID + "'" + vbCrLf

				sql2 = sql2 + "declare @PreishistorieAutoid nvarchar(10) = ''" + vbCrLf
				sql2 = sql2 + "select @PreishistorieAutoid = Autoid from T_PM_VERTRAG_PREISHISTORIE" + vbCrLf
				sql2 = sql2 + "where VertragRefID = @VertragID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is NULL) and PreisTypID = @PreisTypBetriebskosten" + vbCrLf
				sql2 = sql2 + "if (ISNULL(@PreishistorieAutoid,'') <> '')" + vbCrLf
				sql2 = sql2 + "begin" + vbCrLf
				sql2 = sql2 + "update T_PM_VERTRAG_PREISHISTORIE set PreisBis = DATEADD(day, -1, @preisBetriebDatum) where Autoid = @PreishistorieAutoid" + vbCrLf
				sql2 = sql2 + "end" + vbCrLf
				sql2 = sql2 + "insert into T_PM_VERTRAG_PREISHISTORIE(VertragRefID, Preis, PreisVon, CRUID, CRDAT, Anmerkung, PreisTypID) values(@VertragID, @preisBetriebNumber, @preisBetriebDatum,@CHUID,@CHDAT,@preisBetriebBemerkung,@PreisTypBetriebskosten)" + vbCrLf

				ds.ExcecuteNonQuery(sql2)
				CopyDocumentsFromAuftragToVertrag(ds, AuftragID, VertragID, AtvKatBetriebskosten.ToString, "1351", "ProzessDokumente", "1")
				If (dr("StatusNum") = 220) Then
					dr("StatusNum") = 240
					FMAuftragsverwaltung.SaveAuftrag(ds, dr, CInt(dr("CHUID")))
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Handles Auflagen orders in status 220. Orders with DION set produce a mail whose text comes
	''' from Berufungsgericht. Every order then copies its Beginndatum into GueltigBis of the
	''' contract order row and moves to 240.
	''' </summary>
	Private Sub Auflagen(ds As TORTERIODataSource, ByVal drevent As DataRow, ByVal workflow As IBaseWorkflowActivity, ByVal smptServer As String, ByVal smptport As String, ByVal emailcc As String, ByVal emailbcc As String, ByVal autosend As Boolean)
		Dim datatable As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, String.Empty, False, String.Empty, String.Empty, False, BereichID, False, "StatusNum = 220 AND Kategorie=" + AtvKatAuflage.ToString, False, -1, False, False, 0)

		If (Not datatable Is Nothing AndAlso datatable.Rows.Count > 0) Then
			For Each dr As DataRow In datatable.Rows
				' DION is evaluated as a late-bound boolean, so a DBNull value throws and stops
				' the step through Execute's catch.
				If dr("DION") Then
					Dim mailtext As Object = dr("Berufungsgericht")
					Dim mailid As Integer = TORTERIO.BLL.FMCommon.InsertMail(ds, CInt(drevent("ID")), workflow.EventId, drevent("WFId").ToString, EmailTo, emailcc, emailbcc, String.Empty, "", [Subject], "Auftragsmail.htm", smptServer, CInt(smptport), False)
					TORTERIO.BLL.FMCommon.InsertMailParam(ds, mailid, "text", mailtext.ToString)
					If autosend Then TORTERIO.BLL.FMCommon.UpdateMailSend(ds, mailid, autosend)
				End If

				Dim sql1 As String = ""
				sql1 = sql1 & "update T_PM_VERTRAG_AUFTRAG set GueltigBis = @gueltigbis where autoid = @autoid"
				' The key passed is the Schlagwoerter text prefixed with one space. The update
				' runs through RunQuery, and its result table is not used.
				ds.RunQuery(sql1, ds.GetNewParameter("@gueltigbis", dr("Beginndatum")), ds.GetNewParameter("@autoid", " " & dr("Schlagwoerter").ToString))
				If (dr("StatusNum") = 220) Then
					dr("StatusNum") = 240
					FMAuftragsverwaltung.SaveAuftrag(ds, dr, CInt(dr("CHUID")))
				End If
			Next
		End If
	End Sub

End Class
