' Imports pending rows from an API log table into the component and PIDX tables, all inside one
' transaction. Execute loads every unprocessed, non-ignored row ordered by receive date and turns
' empty strings into DBNull. It then creates templates for rows that name a parent template, and
' only after that sends each row by MODUS and STORNO to create, update or delete. Each handled row
' is stamped as processed. Per-row DataRowDataException failures are collected and raised together
' as one AggregateException, which rolls everything back and mails the collected messages to the
' persons resolved from MailToVirtPersPNR.
Imports System.Workflow.ComponentModel
Imports System.Collections.ObjectModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports DOX.Framework.Core
Imports System.Text.RegularExpressions
Imports TORTERIO.BLL.Exceptions

<Serializable>
Public Class IT_API_Import
    Inherits Activity

    ''' <summary>
    ''' Column names in the log table; APIRowIDName identifies a row when it is stamped and is
    ''' reused as the new UID in CreateEquipment.
    ''' </summary>
    Private Const APIRowIDName As String = "API_row_ID"
    Private Const APILogDateProcessedName As String = "API_log_date_processed"
    Private Const APILogDateRecievedName As String = "API_log_date_recieved"
    Private Const APILogRequestIDName As String = "API_log_request_id"
    Private Const APIIgnoreImportName As String = "API_ignore_import"
    ''' <summary>
    ''' Fixed widths for splitting ABLAD and SGTXT in GetDataManagers; ABLAD is checked against the
    ''' same eight digits by its pattern.
    ''' </summary>
    Private Const PNRLength As Integer = 8
    Private Const BarcodeLength As Integer = 8
    Private Const TicketnummerLength As Integer = 9

    ''' <summary>
    ''' Target tables written through InsertUpateManager; LogProcessed writes to LogTableName.
    ''' </summary>
    Private Const KomponenteTableName As String = "TORTERIO_DOX.OT_IT_KOMPONENTE"
    Private Const LogTableName As String = "DI.API_JALVOTIA_ITDoc"
    Private Const PIDXTableName As String = "TORTERIO_DOX.PIDX"

    ''' <summary>
    ''' Set by Execute before any work, because sendErrorMail reads the workflow from it, so
    ''' sendErrorMail only works after Execute has started.
    ''' </summary>
    Private CurrentExecutionContext As ActivityExecutionContext
    ''' <summary>
    ''' Collects the per-row failures that ImportJALVOTIAEquipment later raises together.
    ''' </summary>
    Private Errors As New List(Of DataRowDataException)

    ''' <summary>
    ''' Registered as a workflow dependency property so the PNR of the virtual person can be bound
    ''' in the workflow; sendErrorMail mails the real persons assigned to that PNR.
    ''' </summary>
    Public Shared MailToVirtPersPNRProperty As DependencyProperty = DependencyProperty.Register("MailToVirtPersPNR", GetType(System.String), GetType(IT_API_Import))

    Public Property MailToVirtPersPNR() As System.String
        Get
            Return CStr(GetValue(IT_API_Import.MailToVirtPersPNRProperty))
        End Get
        Set(ByVal value As System.String)
            SetValue(IT_API_Import.MailToVirtPersPNRProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Bound the same way; used unchanged as the subject of the error mail.
    ''' </summary>
    Public Shared MailSubjectProperty As DependencyProperty = DependencyProperty.Register("MailSubject", GetType(System.String), GetType(IT_API_Import))
    Public Property MailSubject() As System.String
        Get
            Return CStr(GetValue(IT_API_Import.MailSubjectProperty))
        End Get
        Set(ByVal value As System.String)
            SetValue(IT_API_Import.MailSubjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances and filled once by createFieldnameDic. It maps each source column to
    ''' "table.column", where the prefix "pidx" or "komponente" picks the target table; an empty
    ''' value means the column is either handled specially in GetDataManagers or not written.
    ''' </summary>
    Private Shared BAI2RKV_Fieldnames As New Dictionary(Of String, String)

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        ' The "FM" data source is used for reading, writing and the error mail alike.
        Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
        Me.CurrentExecutionContext = executionContext
        Try
            If configService IsNot Nothing Then
                Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
                ' One transaction covers template creation and every row, so the whole run is
                ' committed or discarded as a unit.
                ds.BeginTransaction()
                ' Must run before any GetDataManagers call, because the field map drives every
                ' insert and update.
                createFieldnameDic()
                ' Only rows with no processed date and an ignore flag of 0 are loaded; ordering by
                ' receive date applies older messages first, so a create precedes a later update
                ' of the same device. DISTINCT collapses rows that are identical in every selected
                ' column.
                Dim dt As DataTable = ds.RunQuery("SELECT distinct [API_Row_ID],[MBLNR],[MJAHR],[ZEILE],[SERNR],[STORNO],[MODUS],[BUDAT_MKPF],[BUDAT_MKPFSpecified],[CPUDT_MKPF]," +
                        "[CPUDT_MKPFSpecified],[LIFNR],[NAME1],[WERKS],[LGORT],[MATNR],[MAKTX],[SGTXT],[WEMPF],[KOSTL],[ABLAD],[EBELN],[EBELP],[NETPR],[WAERS]," +
                        "[ANLN1],[ANLN2],[AKTIV],[AKTIVSpecified],[DEAKT],[DEAKTSpecified],API_ignore_import,API_log_request_id,[API_log_date_received],API_ParentTemplate " +
                        " FROM  DI.API_JALVOTIA_ITDoc " +
                        "WHERE API_log_date_processed IS NULL AND API_ignore_import = 0 ORDER BY [API_log_date_received]")
                ' Empty strings become DBNull so they are written as NULL, and so ToString-based
                ' checks such as the parent template filter see them as empty.
                For Each row As DataRow In dt.Rows
                    For Each dc As DataColumn In dt.Columns
                        If (row(dc).GetType Is GetType(String) AndAlso row(dc) IsNot Nothing AndAlso row(dc) = "") Then
                            row(dc) = DBNull.Value
                        End If
                    Next
                Next
                ' Templates are created first so that CreateEquipment's lookup by MATNR can
                ' already find templates added in this run.
                CreateDeviceTemplates(ds, dt)
                ImportJALVOTIAEquipment(ds, dt)
            End If
            ' Reached only when nothing was thrown; every row stamp and insert becomes permanent
            ' here.
            ds.CommitTransaction()
        Catch aex As AggregateException
            Dim myEx As AggregateException
            myEx = aex
            Dim innerExceptions As ReadOnlyCollection(Of Exception) = myEx.InnerExceptions
            ' Joins the ShortMessage of each inner exception, one per line; the cast holds because
            ' the list only takes DataRowDataException, and each message already starts with its
            ' row ID.
            Dim s As String = innerExceptions.Aggregate(New System.Text.StringBuilder, Function(sb, innerex) sb.Append(CType(innerex, DataRowDataException).ShortMessage & vbCrLf)).ToString
            LogHandler.LogError(GetType(String), "Fehler beim IT-Datenimport", myEx)
            ds.RollbackTransaction()
            ' Rollback comes before the mail, so the mail records are not part of the discarded
            ' transaction's work.
            sendErrorMail(ds, New Exception("Folgende Fehler sind beim Import der IT-Geräte aufgetreten: " & vbCrLf & s))
        Catch ex As Exception
            LogHandler.LogError(GetType(String), "Fehler beim IT-Datenimport", ex)
            ds.RollbackTransaction()
            sendErrorMail(ds, ex)
        End Try

        ' Closed is returned on success and failure alike, so import errors are reported by mail
        ' and not through the workflow status.
        Return ActivityExecutionStatus.Closed
    End Function
    ''' <summary>
    ''' Erstellt alle Vorlagen für neue Gerätetypen anhand der Zuweisung zu bestehenden Vorlagen
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="devices"></param>
    Private Sub CreateDeviceTemplates(ByVal ds As TORTERIODataSource, ByVal devices As DataTable)
        ' Builds one PIDXTemplateDevice per row with a non-empty API_ParentTemplate, from MAKTX,
        ' the parent template and MATNR; Distinct drops duplicates as judged by that type's
        ' equality.
        Dim templateDevices = From row In devices Where row("API_ParentTemplate").ToString <> String.Empty Select New PIDXTemplateDevice(ds, row("MAKTX").ToString, row("API_ParentTemplate").ToString, row("matnr")) Distinct

        ' Vorlagen anlegen
        For Each tempDevice In templateDevices
            ' Each template is tried on its own, so one existing template does not stop the rest.
            Try
                LogHandler.LogInfo(GetType(IT_API_Import), String.Format("Erstelle Vorlage für {0} mit HID {1} und MATNR {2}", tempDevice.Name, tempDevice.HID, tempDevice.Materialnummer))
                tempDevice.WriteToDB()
            Catch ex As System.Data.ConstraintException
                ' A ConstraintException is taken to mean the template already exists, so it is
                ' only logged as a warning and the loop continues; other exceptions propagate to
                ' Execute.
                LogHandler.LogWarn(GetType(IT_API_Import), $"Vorlage existiert schon, wurde nicht angelegt: {ex.ToString}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Resolves recipients from MailToVirtPersPNR, then stores a mail record whose "text" parameter
    ''' holds the exception message for the LogToMailAPI.htm body template.
    ''' </summary>
    Private Sub sendErrorMail(ByVal ds As TORTERIODataSource, ByVal ex As Exception)
        Dim guid1 As Guid = Guid.NewGuid()
        Dim smtpServer As String = WorkflowHelper.GetAppSetting("SMTPServer")
        Dim smtpPort As String = WorkflowHelper.GetAppSetting("SMTPPort")
        Dim smtpUser As String = WorkflowHelper.GetAppSetting("SMTPUser")
        Dim smtpPass As String = WorkflowHelper.GetAppSetting("SMTPPass")
        Dim mailFrom As String = WorkflowHelper.GetAppSetting("MailFrom")
        Dim mailCC As String = WorkflowHelper.GetAppSetting("MailCC", "")
        Dim mailBCC As String = WorkflowHelper.GetAppSetting("MailBCC", "")
        Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(Me.CurrentExecutionContext)
        WorkflowHelper.ReloadEventParam(Me.CurrentExecutionContext)
        Dim paramFromWorkflow As Object = WorkflowHelper.GetParamFromWorkflow(wf)
        Dim tagDataFromWorkflow As Object = WorkflowHelper.GetTagDataFromWorkflow(wf)
        ' The workflow's event row supplies the ID stored with the mail.
        Dim row1 As DataRow = PMClient.GetEventRow(ds, wf.EventId)
        ' Decides whether the mail is flagged for automatic sending in the workflow's area and
        ' subarea.
        Dim flag As Boolean = PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich)


        ' Empfänger ermitteln
        Dim lst As New HashSet(Of String)
        Dim links As Integer = 0
        ' Fills lst with the PNRs of the real persons assigned to the virtual person; the HashSet
        ' keeps each PNR once.
        FMPersonVirtuelle.GetZuweisungRealePersonen(ds, MailToVirtPersPNR, False, links, lst)
        Dim idParams As New List(Of System.Data.Common.DbParameter)
        Dim druckersLst As String = String.Empty
        ' One named parameter per PNR keeps the IN list parameterized; three PNRs give
        ' "@id0,@id1,@id2".
        For Each pnr In lst
            Dim paramName As String = "@id" & idParams.Count
            idParams.Add(ds.GetNewParameter(paramName, pnr))
            druckersLst &= paramName & ","
        Next
        druckersLst = druckersLst.TrimEnd(",")
        ' With no recipients, "in (NULL)" matches no row, so the query stays valid and the To list
        ' ends up empty.
        If druckersLst = String.Empty Then druckersLst = "NULL"
        Dim dt As DataTable = ds.RunQuery("select email from T_telvz_vwMitarbeiterErw where id in (" & druckersLst & ")", idParams.ToArray())
        Dim sMailTo As String = String.Empty
        For Each dr As DataRow In dt.Rows
            sMailTo = sMailTo & dr("Email") & ","
        Next
        sMailTo = sMailTo.TrimEnd(",")


        ' Mail-Parameter vorbereiten
        Dim row2 As DataRow = row1
        ' Keeps the part after the last underscore, so "X_12" gives "12"; with no underscore
        ' LastIndexOf returns -1 and the whole ID is kept.
        Dim evtId As String = wf.EventId.Substring(wf.EventId.LastIndexOf("_") + 1)
        Dim sSubject As String = MailSubject
        Dim sBodyFilename As String = "LogToMailAPI.htm"
        Dim htmlText As String = ex.Message
        ' The SMTPPort setting must be numeric, because CInt throws on anything else.
        Dim mailID As Integer = FMCommon.InsertMail(ds, CInt(row2("ID")), guid1.ToString, evtId, sMailTo, mailCC, mailBCC, mailFrom, "", sSubject, sBodyFilename, smtpServer, CInt(smtpPort), False)
        FMCommon.InsertMailParam(ds, mailID, "text", htmlText)
        FMCommon.UpdateMailSend(ds, mailID, flag)
    End Sub

    ''' <summary>
    ''' The NAME1 key serves as a marker that the shared map is already filled, so the adds run only
    ''' once per process.
    ''' </summary>
    Private Sub createFieldnameDic()
        If Not BAI2RKV_Fieldnames.ContainsKey("NAME1") Then
            BAI2RKV_Fieldnames.Add("STORNO", "")
            BAI2RKV_Fieldnames.Add("MODUS", "")
            ' Example: a row's MBLNR value is written to WARENAUSGANGSBEL_SAP in the component
            ' table.
            BAI2RKV_Fieldnames.Add("MBLNR", "komponente.WARENAUSGANGSBEL_SAP")
            BAI2RKV_Fieldnames.Add("BUDAT_MKPF", "komponente.Ausgabedatum")
            BAI2RKV_Fieldnames.Add("NAME1", "komponente.kom_lieferant")
            BAI2RKV_Fieldnames.Add("MAKTX", "pidx.NAME")
            BAI2RKV_Fieldnames.Add("WEMPF", "komponente.Abteilung")
            BAI2RKV_Fieldnames.Add("KOSTL", "komponente.kom_kostenstelle")
            BAI2RKV_Fieldnames.Add("EBELN", "komponente.banfb")
            BAI2RKV_Fieldnames.Add("NETPR", "komponente.kom_ask")
            BAI2RKV_Fieldnames.Add("ANLN1", "pidx.SERIALNR2")
            BAI2RKV_Fieldnames.Add("AKTIV", "komponente.AKTIVIERUNGSDATUM")
            BAI2RKV_Fieldnames.Add("DEAKT", "pidx.AUSDAT")

            BAI2RKV_Fieldnames.Add("LIFNR", "komponente.Liefernummer")
            BAI2RKV_Fieldnames.Add("MATNR", "komponente.SAPMATNRTemplate")
            BAI2RKV_Fieldnames.Add("SERNR", "pidx.serialnr")
            BAI2RKV_Fieldnames.Add("ABLAD", "") 'in Separator auftrennen Komponente: Anwender
            BAI2RKV_Fieldnames.Add("SGTXT", "") ' komponente: Ticketnummer
            BAI2RKV_Fieldnames.Add("MJAHR", "")
            BAI2RKV_Fieldnames.Add("ZEILE", "")
            BAI2RKV_Fieldnames.Add("CPUDT_MKPF", "")
            BAI2RKV_Fieldnames.Add("WERKS", "")
            BAI2RKV_Fieldnames.Add("LGORT", "")
            BAI2RKV_Fieldnames.Add("EBELP", "")
            BAI2RKV_Fieldnames.Add("ANLN2", "")
            BAI2RKV_Fieldnames.Add("WAERS", "")
        End If
    End Sub

    ''' <summary>
    ''' Importiert die Komponenten/Devices
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="dt"></param>
    Private Sub ImportJALVOTIAEquipment(ByVal ds As TORTERIODataSource, ByVal dt As DataTable)
        ' Each row is handled in loaded order by MODUS: "N" creates; "U" deletes when STORNO is
        ' "X" and updates otherwise. Rows with any other MODUS get no stamp and are loaded again
        ' next run.
        dt.Select("MODUS = 'N'")
        dt.Select("MODUS = 'U'")
        dt.Select("STORNO = 'X'")
        For Each row As DataRow In dt.Rows
            Try
                Select Case row("MODUS")
                    Case "N"
                        CreateEquipment(ds, row)
                    Case "U"
                        If (row("STORNO").ToString = "X") Then
                            DeleteEquipment(ds, row)
                        Else
                            UpdateEquipment(ds, row)
                        End If
                End Select
            Catch e As DataRowDataException
                ' Prefixing the row ID lets each line of the mail name the log row it came from.
                e.ShortMessage = row(APIRowIDName).ToString() & ": " & e.ShortMessage
                Errors.Add(e)
            End Try
        Next
        ' Raised only after all rows have been tried, so one mail reports every failing row.
        If Errors.Count > 0 Then
            Throw New AggregateException("Es sind Fehler beim Importieren der Daten aufgetreten:", Errors)
        End If

    End Sub

    ''' <summary>
    ''' Marks the device's PIDX entry as Deleted by UID instead of removing any row, then stamps the
    ''' log row.
    ''' </summary>
    Private Shared Sub DeleteEquipment(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        Dim seriennummerRow As DataRow = GetSeriennummerTable(ds, row("sernr"), row("matnr"))
        ' The ignore flag is checked again even though Execute loads only rows where it is 0.
        If (seriennummerRow IsNot Nothing AndAlso Not row(APIIgnoreImportName)) Then
            Dim pidmUpdateMgr As New InsertUpateManager(ds, PIDXTableName)
            pidmUpdateMgr.AddDataParameter("STATE", PIDXEntryState.Deleted)
            pidmUpdateMgr.AddWhereParameter("UID", seriennummerRow("UID"))
            pidmUpdateMgr.PerformUpdate()
            LogProcessed(ds, row(APIRowIDName))
        Else
            ' Thrown when no component matches SERNR and MATNR, so the row is reported and left
            ' unstamped.
            Throw New DataRowDataException($"Das zu löschende Gerät mit SERNR {row("sernr")}, MATNR {row("matnr")} existiert nicht!", row)
        End If
    End Sub

    ''' <summary>
    ''' Writes the mapped fields to both tables for the component found by SERNR and MATNR.
    ''' </summary>
    Private Shared Sub UpdateEquipment(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        Dim seriennummerRow As DataRow = GetSeriennummerTable(ds, row("sernr"), row("matnr"))
        If (seriennummerRow IsNot Nothing AndAlso Not row(APIIgnoreImportName)) Then
            ' Index 0 is the component manager and index 1 the PIDX manager, as returned by
            ' GetDataManagers; both are restricted to the same UID.
            Dim updateMgrs As InsertUpateManager() = GetDataManagers(ds, row)
            updateMgrs(0).AddWhereParameter("UID", seriennummerRow("UID"))
            updateMgrs(0).PerformUpdate()
            updateMgrs(1).AddWhereParameter("UID", seriennummerRow("UID"))
            updateMgrs(1).PerformUpdate()
            LogProcessed(ds, row(APIRowIDName))
        Else
            Throw New DataRowDataException($"Das zu löschende Gerät mit SERNR {row("sernr")}, MATNR {row("matnr")} existiert nicht!", row)
        End If
    End Sub

    ''' <summary>
    ''' Creates a device only when no component with the same SERNR and MATNR exists, placing it
    ''' under the folder derived from exactly one template for its MATNR.
    ''' </summary>
    Private Shared Sub CreateEquipment(ByVal ds As TORTERIODataSource, ByVal row As DataRow)
        Dim seriennummerRow As DataRow = GetSeriennummerTable(ds, row("sernr"), row("matnr"))
        If (seriennummerRow Is Nothing) Then
            ' Check auf MATNR
            Dim paramid As System.Data.Common.DbParameter = ds.GetNewParameter("@MATNR", row("MATNR"))
            ' Templates are components whose HID starts with "@" and whose SAPMATNRTemplate equals
            ' the row's MATNR; the "@%" is a literal LIKE pattern, not a parameter.
            Dim sql As String = "SELECT pidx.hid, pidx.TYPE_UID, pidx.uid UID " &
                "FROM TORTERIO_DOX.PIDX pidx " &
                "INNER JOIN TORTERIO_DOX.OT_IT_KOMPONENTE komp On pidx.hid = komp.hid And komp.hid Like '@%' " &
                "WHERE SAPMATNRTemplate = @MATNR"
            Dim dt As DataTable = ds.RunQuery(sql, paramid)
            Dim cntvorlage As Integer = dt.Rows.Count
            ' Zero templates and several templates are both errors; only exactly one leads to
            ' creation.
            Select Case cntvorlage
                Case 0 ' wenn keine Vorlage vorhanden
                    Throw New DataRowDataException("Zur MATNR " & row("MATNR") & " (Gerät " & row("MAKTX") & ") wurde keine Vorlage gefunden!", row)
                Case 1 ' wenn genau 1, dann Erzeugung
                    Dim vorlagerow As DataRow = dt.Rows(0)
                    Dim vorlagehid As New HID(vorlagerow("HID").ToString())
                    Dim vorlageparenthidstr As String = vorlagehid.Parent.ToString()

                    ' Looks for the single PIDX entry at intend 1 with an HID starting
                    ' "Komponenten-" that references the template's parent as its template; the
                    ' new device is placed under that entry.
                    Dim dtexistingparent As DataTable = ds.RunQuery(
                        "SELECT HID FROM TORTERIO_DOX.PIDX WHERE REF_TEMPLATE_UID = (SELECT UID FROM TORTERIO_DOX.PIDX WHERE HID = @refparenthid) AND intend = 1 and HID like 'Komponenten-%'",
                        ds.GetNewParameter("@refparenthid", vorlageparenthidstr))
                    If (dtexistingparent.Rows.Count <> 1) Then
                        Throw New DataRowDataException("Es wurde keine oder mehrere Überelement(e) gefunden.", row)
                    Else
                        ' The new HID is the folder HID plus the row ID with hyphens turned into
                        ' underscores; folder "Komponenten-A" and row ID "ab-cd" give
                        ' "Komponenten-A-ab_cd".
                        Dim newhid As Object = dtexistingparent.Rows(0)("HID") & "-" & row(APIRowIDName).ToString.Replace("-", "_")
                        Dim managers As InsertUpateManager() = GetDataManagers(ds, row)
                        managers(0).AddDataParameter("HID", newhid)
                        ' The row ID also becomes the UID in both tables, which links the
                        ' component row to its PIDX entry.
                        managers(0).AddDataParameter("UID", row(APIRowIDName).ToString())
                        ' The next component number for the template's type comes from a database
                        ' function, converted to text.
                        Dim komp_komponente As Object = ds.RunQuery(
                            "SELECT convert(nvarchar(max), dbo.GetNextKomponentNr(@type_uid, ''))",
                            ds.GetNewParameter("@type_uid", vorlagerow("TYPE_UID"))).Rows(0)(0)
                        managers(0).AddDataParameter("kom_komponente", komp_komponente)
                        ' The component row is inserted before its PIDX entry.
                        managers(0).PerformInsert()
                        managers(1).AddDataParameter("HID", newhid)
                        managers(1).AddDataParameter("UID", row(APIRowIDName))
                        managers(1).AddDataParameter("HID_TYPEID", 1)
                        managers(1).AddDataParameter("CHILDS", 0)
                        ' Intend 2 sits one level below the intend 1 folder found above; the entry
                        ' is created as Released and references the template's UID.
                        managers(1).AddDataParameter("INTEND", 2)
                        managers(1).AddDataParameter("STATE", PIDXEntryState.Released)
                        managers(1).AddDataParameter("TYPE_UID", vorlagerow("TYPE_UID"))
                        managers(1).AddDataParameter("REF_TEMPLATE_UID", vorlagerow("UID"))
                        managers(1).AddDataParameter("CRDAT", Now)
                        managers(1).AddDataParameter("CRUID", 0)
                        managers(1).PerformInsert()
                        LogProcessed(ds, row(APIRowIDName))
                    End If
                ' The message lists every template found, so the duplicates can be cleaned up by
                ' hand.
                Case Else ' wenn gt 1 Vorlagen gefunden
                    Dim inhalt = ""
                    For Each vorlage As DataRow In dt.Rows
                        inhalt &= vbNewLine & rowToString(vorlage)
                    Next
                    Throw New DataRowDataException("Zur MATNR " & row("MATNR") & "(Gerät " & row("MAKTX") & ") wurden mehr als eine Vorlage gefunden!" & vbNewLine & "Gefundene Duplikate: " & vbNewLine & inhalt, row)
            End Select
        Else
            Throw New DataRowDataException($"Das anzulegende Gerät mit SERNR {row("sernr")}, MATNR {row("matnr")} existiert bereits!", row)
        End If
    End Sub

    ''' <summary>
    ''' Sucht nach einer Seriennummer mit entsprechender Matnr
    ''' </summary>
    ''' <param name="seriennummer"></param>
    ''' <param name="matnr"></param>
    ''' <returns>Zeile der Seriennummertabelle</returns>
    ''' <remarks>Ignoriert Einträge in der CustomField-Tabelle</remarks>
    Private Shared Function GetSeriennummerTable(ByVal ds As TORTERIODataSource,
                                            seriennummer As String,
                                            matnr As String) As DataRow
        ' A missing serial number throws a plain Exception rather than DataRowDataException, so it
        ' is not collected per row and aborts the whole run.
        If seriennummer Is Nothing OrElse seriennummer = "" Then
            Throw New Exception("Keine Seriennummer angegeben!")
        End If
        Dim sqlparams(1) As System.Data.Common.DbParameter
        sqlparams(0) = ds.GetNewParameter("seriennummer", seriennummer)
        sqlparams(1) = ds.GetNewParameter("matnr", matnr)
        ' The left join still returns components without a PIDX entry, with an empty UID; when
        ' several rows match, only the first is used.
        Dim dt As DataTable = ds.RunQuery("SELECT serialnr, pidx.UID FROM TORTERIO_DOX.OT_IT_KOMPONENTE kom left join torterio_dox.pidx pidx on pidx.uid = kom.uid WHERE serialnr = @seriennummer AND SAPMATNRTemplate = @matnr", sqlparams)
        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds unsaved managers for the component table (index 0) and the PIDX table (index 1),
    ''' filled with the row's mapped values; callers add the keys and run the insert or update.
    ''' </summary>
    Public Shared Function GetDataManagers(ds As TORTERIODataSource, row As DataRow) As InsertUpateManager()
        Dim DevicetableMgr As New InsertUpateManager(ds, KomponenteTableName)
        Dim pidxtableMgr As New InsertUpateManager(ds, PIDXTableName)
        ' Every write through these managers records change user 0 and the current time on the
        ' PIDX entry.
        pidxtableMgr.AddDataParameter("CHUID", 0)
        pidxtableMgr.AddDataParameter("CHDAT", Now)
        Dim id As String = row(APIRowIDName).ToString
        For Each de As KeyValuePair(Of String, String) In BAI2RKV_Fieldnames
            If (de.Value <> "") Then
                ' Splits "table.column" into the target prefix and the column name.
                Dim x As String() = de.Value.Split(".")
                Select Case x(0)
                    Case "pidx"
                        pidxtableMgr.AddDataParameter(x(1), row(de.Key))
                    Case "komponente"
                        Select Case x(1).ToLower
                            Case "abteilung"
                                ' Only three specific codes are turned into fixed labels; any
                                ' other value leaves the column unset.
                                If row(de.Key).ToString = "900000" Then
                                    DevicetableMgr.AddDataParameter(x(1), "JALVOTIA")
                                ElseIf row(de.Key).ToString = "900001" Then
                                    DevicetableMgr.AddDataParameter(x(1), "SYRERIA")
                                ElseIf row(de.Key).ToString = "900002" Then
                                    DevicetableMgr.AddDataParameter(x(1), "DORMEDOR")
                                End If
                            Case Else
                                DevicetableMgr.AddDataParameter(x(1), row(de.Key))
                        End Select
                End Select
            Else
                ' Entries with an empty target are read as text, with DBNull treated as "".
                Dim val As String = ""
                If (row(de.Key) IsNot Nothing AndAlso Not IsDBNull(row(de.Key))) Then
                    val = row(de.Key).ToString
                Else
                    val = ""
                End If
                Select Case de.Key
                    Case "ABLAD"
                        'Wenn Ablageort nicht leer ist
                        If Not String.IsNullOrEmpty(val) Then
                            Try
                                ' Values that start with eight digits and ";" carry an external
                                ' PNR and a name. The digits are looked up as the user's PNR, and
                                ' the name starts two characters after them, skipping the ";" and
                                ' one more character. Any other value goes to kom_anw_initialen
                                ' unchanged.
                                If Regex.IsMatch(val, "^\d{8};.*") Then
                                    'Neue Daten abgelageort:PNRExtern;Name
                                    DevicetableMgr.AddDataParameter("ANWENDER_PNR", GetPNRFromPNRExtern(ds, val.Substring(0, PNRLength)))
                                    DevicetableMgr.AddDataParameter("ANWENDER_NAME", val.Substring(PNRLength + 2))
                                Else
                                    DevicetableMgr.AddDataParameter("kom_anw_initialen", val)
                                End If

                            Catch ex As Exception
                                ' Any parse or lookup failure becomes a row error. For example,
                                ' "12345678;" is too short to hold a name, so Substring throws,
                                ' and several PNR matches also end up here.
                                Throw New DataRowDataException("Im Feld 'ABLAD' sind ungültige Daten hinterlegt. Datensatz: ", row, ex)
                            End Try
                        End If
                    Case "SGTXT"
                        If Not String.IsNullOrEmpty(val) Then
                            ' In das Feld soll Ticket- und Barcodenummer rein. Zahlen zusammenhängend, getrennt mit ';'
                            Try
                                ' The first nine characters are the ticket number. A barcode is
                                ' read only when the value has at least 18 characters: eight
                                ' characters after one separator, so "123456789;87654321" gives
                                ' ticket "123456789" and barcode "87654321".
                                Dim ticketnr As String = val.Substring(0, TicketnummerLength)
                                DevicetableMgr.AddDataParameter("TICKETNUMMER", ticketnr)
                                If val.Length >= TicketnummerLength + BarcodeLength + 1 Then
                                    Dim barcode As String = val.Substring(TicketnummerLength + 1, BarcodeLength)
                                    DevicetableMgr.AddDataParameter("inventarnummer", barcode)
                                End If
                            Catch ex As Exception
                                ' Unlike ABLAD, a bad SGTXT only logs a warning, and the row is
                                ' still written without those fields.
                                LogHandler.LogWarn(GetType(IT_API_Import), "Im Feld 'SGTXT' sind ungültige Daten hinterlegt. Datensatz: " & rowToString(row))
                            End Try
                        End If
                End Select
            End If
        Next
        ' SERIENNUMMER is set from SERNR in addition to whatever the map writes.
        DevicetableMgr.AddDataParameter("SERIENNUMMER", row("SERNR"))
        Return {DevicetableMgr, pidxtableMgr}
    End Function

    ''' <summary>
    ''' Returns Nothing when no person has this external PNR, the PNR when exactly one has it, and
    ''' throws when several do.
    ''' </summary>
    Private Shared Function GetPNRFromPNRExtern(ds As TORTERIODataSource, PNRExtern As String) As String
        Dim params(0) As System.Data.Common.DbParameter
        params(0) = ds.GetNewParameter("@pnrextern", PNRExtern)
        Dim pnrExternRows As DataTable = ds.RunQuery("SELECT PNR FROM T_FMS_PERSON WHERE PNREXTERN = @pnrextern", params)
        Select Case pnrExternRows.Rows.Count
            Case 0
                Return Nothing
            Case 1
                Return pnrExternRows.Rows(0)("PNR")
            Case Else
                Throw New Exception("Zu der angegebenen externen PNR wurden mehrere PNR gefunden: " + PNRExtern)
        End Select
    End Function

    ' Hilfsfunktion
    Public Shared Function rowToString(ByVal row As System.Data.DataRow) As String
        Try
            Dim result As String = vbNewLine & "Datensatz: " & vbNewLine
            For Each col As DataColumn In row.Table.Columns
                result = result & col.ColumnName & ": " & row(col).ToString & vbNewLine
            Next
            Return result
        Catch
            Return "Fehler beim Auslesen des Datensatzes" & vbNewLine
        End Try
    End Function
    ''' <summary>
    ''' Sets the processed date on the log row with this API_row_ID, which keeps the row out of the
    ''' next Execute query; because it runs inside the transaction, a rollback undoes it.
    ''' </summary>
    Public Shared Sub LogProcessed(ByVal ds As TORTERIODataSource, ByVal id As Guid)
        Dim apiLogMgr As New InsertUpateManager(ds, LogTableName)
        apiLogMgr.AddDataParameter(APILogDateProcessedName, Now)
        apiLogMgr.AddWhereParameter(APIRowIDName, id)
        apiLogMgr.PerformUpdate()
    End Sub

End Class
