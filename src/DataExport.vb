' Workflow activity that runs a SQL text or a list of stored procedures against the "FM" data
' source and passes each non-empty result table to an e-mail step and a file step. Execute
' resolves the data source and the workflow context, then BeginnFileExport drives everything
' inside one transaction. EmailVersenden queues a mail with the table as attachment, and
' FileSpeichern writes CSV, tab-separated text or XML into a directory. Names, paths, recipients
' and CSV options live in workflow dependency properties, and the per-group filter path overwrites
' some of them while it runs. Each step appends timestamped lines to MailText, which is stored
' with every queued mail.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Extensions
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports System.ComponentModel
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.IO
Imports System.IO.Compression
Imports CsvHelper
Imports System.Data.Common

''' <summary>
''' Serializable activity. The log4net logger is marked NonSerialized, so it is not persisted with
''' the activity and is assigned again in Execute once the configuration service is found.
''' </summary>
<Serializable()> Public Class DataExport
    Inherits Activity

    ''' <summary>
    ''' Assigned in Execute. LogInfo writes through it, so LogInfo must not run before Execute has
    ''' set it.
    ''' </summary>
    <NonSerialized()> Friend Log As log4net.ILog

    ''' <summary>
    ''' Parameter object and tag data of the hosting workflow, captured in Execute only when a
    ''' workflow is found in the context.
    ''' </summary>
    Private m_Param As Object
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Each property below is backed by a DependencyProperty registered on DataExport, so the
    ''' workflow runtime stores its value and the PropertyMetadata default applies until it is set.
    ''' When this one is true, EmailVersenden adds the exported table as the HTML mail parameter
    ''' "table".
    ''' </summary>
    Public Shared ShowTableInMailProperty As DependencyProperty = DependencyProperty.Register("ShowTableInMail", GetType(Boolean),
                                                                                             GetType(DataExport), New PropertyMetadata(False))
    <Description("Export wird angezeigt in der Mail")> _
    <Category("TORTERIO")> _
    Public Property ShowTableInMail() As Boolean
        Get
            Return CBool(Me.GetValue(ShowTableInMailProperty))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(ShowTableInMailProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Semicolon-separated list that BeginnFileExport splits on ";" and runs in order, e.g. "a;b"
    ''' runs a, then b. The registered default is non-empty text.
    ''' </summary>
    Public Shared Name_StoredProceduresProperty As DependencyProperty = DependencyProperty.Register("Name_StoredProcedures", GetType(String),
                                                                                                    GetType(DataExport), New PropertyMetadata("DExp.Name_StoredProcedures"))
    <Description("Name von Stored Procedure die die Daten liefern.")> _
    <Category("TORTERIO")> _
    Public Property Name_StoredProcedures() As String
        Get
            Return CStr(Me.GetValue(Name_StoredProceduresProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Name_StoredProceduresProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Whenever this text is non-empty it takes precedence over the stored procedures. The
    ''' registered default "DI.SQL_Statement" is non-empty, so the procedure path runs only after
    ''' this is set to an empty string.
    ''' </summary>
    Public Shared SQL_StatementProperty As DependencyProperty = DependencyProperty.Register("SQL_Statement", GetType(String),
                                                                                            GetType(DataExport), New PropertyMetadata("DI.SQL_Statement"))
    <Description("Name des Feldes mit dem SQL_Statemention.")> _
    <Category("TORTERIO")> _
    Public Property SQL_Statement() As String
        Get
            Return CStr(Me.GetValue(SQL_StatementProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(SQL_StatementProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Names a procedure returning one row per group, with the columns Group_Field,
    ''' Group_Field_Value, email, csv, Adresse and optionally SaveFileName. An empty value switches
    ''' the per-group split off.
    ''' </summary>
    Public Shared Name_StoredProcedureFilterProperty As DependencyProperty = DependencyProperty.Register("Name_StoredProcedureFilter", GetType(String),
                                                                                                    GetType(DataExport), New PropertyMetadata("DI.Name_StoredProcedureFilter"))
    <Description("Name von Stored Procedure die die Filterdaten des Boards liefern für die Mehrmandant Thematik.")> _
    <Category("TORTERIO")>
    Public Property Name_StoredProcedureFilter() As String
        Get
            Return CStr(Me.GetValue(Name_StoredProcedureFilterProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Name_StoredProcedureFilterProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Decides on e-mail only for unfiltered results. In the filter path, each group row's email
    ''' column decides instead.
    ''' </summary>
    Public Shared Send_EMailProperty As DependencyProperty = DependencyProperty.Register("Send_EMail", GetType(Boolean),
                                                                                        GetType(DataExport), New PropertyMetadata(False))
    <Description("Mit dieser property wird angegeben,ob ein EMail mit Export geschicht wird")> _
    <Category("TORTERIO")> _
    Public Property Send_EMail() As Boolean
        Get
            Return CBool(Me.GetValue(Send_EMailProperty))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(Send_EMailProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Target directory for FileSpeichern. A SavePath column in the result overrides it, and the
    ''' filter path replaces it with each group's Adresse.
    ''' </summary>
    Public Shared Save_FilepfadProperty As DependencyProperty = DependencyProperty.Register("Save_Filepfad", GetType(String),
                                                                                            GetType(DataExport), New PropertyMetadata("DI.Save_Filepfad"))
    <Description("Pfad in dem das File gespeichert wird")> _
    <Category("TORTERIO")> _
    Public Property Save_Filepfad() As String
        Get
            Return CStr(Me.GetValue(Save_FilepfadProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Save_FilepfadProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When empty, FileSpeichern builds "Export_&lt;procedure or
    ''' SQLStatement&gt;_&lt;timestamp&gt;". The extension always follows Save_FileFormat and is
    ''' never taken from this value.
    ''' </summary>
    Public Shared Save_FileNameProperty As DependencyProperty = DependencyProperty.Register("Save_FileName", GetType(String),
                                                                                            GetType(DataExport), New PropertyMetadata("DI.Save_FileName"))
    <Description("Name des Files, wenn nichts angegeben wird mit dem Namen der Storedprocedure, XML wird automatisch als Dateiendung hinzugefügt")> _
    <Category("TORTERIO")> _
    Public Property Save_FileName() As String
        Get
            Return CStr(Me.GetValue(Save_FileNameProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Save_FileNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A .NET date format string. When it and Save_FileName are both non-empty, FileSpeichern
    ''' appends "_" plus Now formatted with it, e.g. "Report" with "yyyyMMdd" gives "Report_"
    ''' followed by eight digits. The mail attachment name ignores it.
    ''' </summary>
    Public Shared Save_FilenameMitDatumProperty As DependencyProperty = DependencyProperty.Register("Save_FilenameMitDatum", GetType(String),
                                                                                            GetType(DataExport), New PropertyMetadata(""))
    <Description("Bei dieser Property kann man gemeinsam mit SaveFilename Datumsbestandteile vergeben")> _
    <Category("TORTERIO")> _
    Public Property Save_FilenameMitDatum() As String
        Get
            Return CStr(Me.GetValue(Save_FilenameMitDatumProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Save_FilenameMitDatumProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Taken as given. When To, CC and BCC are all empty, EmailVersenden reads the EmailTo, EmailCC
    ''' and EmailBCC columns of the first result row instead.
    ''' </summary>
    Public Shared Email_SendToProperty As DependencyProperty = DependencyProperty.Register("Email_SendTo", GetType(String),
                                                                                           GetType(DataExport), New PropertyMetadata("DI.Email_SendTo"))
    <Description("Name des Feldes mit der Empfänger Adresse.")> _
    <Category("TORTERIO")> _
    Public Property Email_SendTo() As String
        Get
            Return CStr(Me.GetValue(Email_SendToProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Email_SendToProperty, value)
        End Set
    End Property

    Public Shared Email_SendCCProperty As DependencyProperty = DependencyProperty.Register("Email_SendCC", GetType(String),
                                                                                           GetType(DataExport), New PropertyMetadata("DI.Email_SendCC"))
    <Description("Name des Feldes mit der CC Empfänger Adresse.")> _
    <Category("TORTERIO")> _
    Public Property Email_SendCC() As String
        Get
            Return CStr(Me.GetValue(Email_SendCCProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Email_SendCCProperty, value)
        End Set
    End Property

    Public Shared Email_SendBCCProperty As DependencyProperty = DependencyProperty.Register("Email_SendBCC", GetType(String),
                                                                                           GetType(DataExport), New PropertyMetadata("DI.Email_SendBCC"))
    <Description("Name des Feldes mit der BCC Empfänger Adresse.")> _
    <Category("TORTERIO")> _
    Public Property Email_SendBCC() As String
        Get
            Return CStr(Me.GetValue(Email_SendBCCProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(Email_SendBCCProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Selects both the writer used for the saved file and the builder used for the mail
    ''' attachment. The default is csv.
    ''' </summary>
    Public Shared Save_FileFormatProperty As DependencyProperty = DependencyProperty.Register("Save_FileFormat", GetType(EnumSaveFormat),
                                                                                              GetType(DataExport), New PropertyMetadata(EnumSaveFormat.csv))

    <Description("TORTERIO# : Das Format in welchem das File gespeichert wird.")>
    <Category("TORTERIO#")>
    Public Property Save_FileFormat() As EnumSaveFormat
        Get
            Return CType(Me.GetValue(Save_FileFormatProperty), EnumSaveFormat)
        End Get
        Set(ByVal value As EnumSaveFormat)
            Me.SetValue(Save_FileFormatProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The literal text "vbTab" is translated into a tab character by ExportCSVFileSave, and any
    ''' other text is used as the delimiter as is. It applies only to the saved CSV file.
    ''' </summary>
    Public Shared CsvExport_DelimiterProperty As DependencyProperty = DependencyProperty.Register("CsvExport_Delimiter", GetType(String),
                                                                                        GetType(DataExport), New PropertyMetadata(";"))

    <Description("Gibt an, welches Trennzeichen verwendet werden soll (z.B.semicolon oder vbTab)")> _
    <Category("TORTERIO")> _
    Public Property CsvExport_Delimiter() As String
        Get
            Return CStr(Me.GetValue(CsvExport_DelimiterProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(CsvExport_DelimiterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only its first character is used, through CChar, as the CsvHelper quote character of the
    ''' saved CSV file.
    ''' </summary>
    Public Shared CsvExport_QuoteProperty As DependencyProperty = DependencyProperty.Register("CsvExport_Quote", GetType(String),
                                                                                           GetType(DataExport), New PropertyMetadata(""""))

    <Description("Wenn ein Freizeichen im Text vorkommt, wird dieses vorr dem Freizeichen geschricben, z.B. Double Quotes ("")")> _
    <Category("TORTERIO")> _
    Public Property CsvExport_Quote() As String
        Get
            Return CStr(Me.GetValue(CsvExport_QuoteProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(CsvExport_QuoteProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When true, CsvHelper encloses every field of the saved CSV in the quote character, not only
    ''' the fields that need it.
    ''' </summary>
    Public Shared CsvExport_QuoteAllProperty As DependencyProperty = DependencyProperty.Register("CsvExport_QuoteAll", GetType(Boolean),
                                                                                        GetType(DataExport), New PropertyMetadata(False))

    <Description("Gibt an, ob alle Felder in Freizeichen geschrieben werden sollen")> _
    <Category("TORTERIO")> _
    Public Property CsvExport_QuoteAll() As Boolean
        Get
            Return CBool(Me.GetValue(CsvExport_QuoteAllProperty))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(CsvExport_QuoteAllProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Collects every LogInfo and LogError line. Nothing in this class clears it, so lines from
    ''' earlier executions of the same instance remain. It is queued with each mail as the parameter
    ''' "Logging".
    ''' </summary>
    Public Shared MailTextProperty As DependencyProperty = DependencyProperty.Register("MailText", GetType(String), GetType(DataExport))
    ''' <summary>
    ''' Inhalt des Logs
    ''' </summary>
    <Browsable(False)> _
    Public Property MailText() As String
        Get
            Return CStr(Me.GetValue(MailTextProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(MailTextProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Subject passed to FMCommon.InsertMail for every queued export mail.
    ''' </summary>
    Public Shared ReadOnly MailBetreffProperty As DependencyProperty = DependencyProperty.Register("MailBetreff", GetType(System.String), GetType(DataExport), New PropertyMetadata("Email Datenexport"))
    ''' <summary>
    ''' Betreff des Summary Email
    ''' </summary>
    <Description("Betreff des versendeten Emails")> _
    <Category("Operation")> _
    Public Property MailBetreff() As System.String
        Get
            Return CStr(GetValue(MailBetreffProperty))
        End Get
        Set(ByVal value As System.String)
            SetValue(MailBetreffProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Template name passed to FMCommon.InsertMail for every queued export mail.
    ''' </summary>
    Public Shared ReadOnly MailVorlageProperty As DependencyProperty = DependencyProperty.Register("MailVorlage", GetType(System.String), GetType(DataExport), New PropertyMetadata("Blank.htm"))
    ''' <summary>
    ''' Vorlage des Summary Email
    ''' </summary>
    <Description("Vorlage die für den Email Versand verwendet wird")> _
    <Category("TORTERIO#")> _
    Public Property MailVorlage() As System.String
        Get
            Return CStr(GetValue(MailVorlageProperty))
        End Get
        Set(ByVal value As System.String)
            SetValue(MailVorlageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Always reports Closed, so the activity completes synchronously. Without the configuration
    ''' service, nothing is exported or logged.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not configService Is Nothing Then
            Dim dsFM As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            ' Set before the first LogInfo call, which writes through Log.
            Log = log4net.LogManager.GetLogger(GetType(DataExport))

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            ' Without a workflow in the context, the parameter and tag fields keep their previous
            ' values and the export still runs.
            If Not wf Is Nothing Then
                ' Event parameters are reloaded before the parameter object is read, so it
                ' reflects the current event.
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            LogInfo("Beginn Export")
            BeginnFileExport(dsFM, executionContext)

        End If

        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Runs the whole export in one transaction on ds. Errors inside EmailVersenden, FileSpeichern
    ''' and the group loop are caught and logged there. Only failures outside those handlers, such
    ''' as a failing query, reach the outer handler, which rolls back and records the error in
    ''' MailText.
    ''' </summary>
    Private Sub BeginnFileExport(ByVal ds As TORTERIODataSource, ByVal executionContext As ActivityExecutionContext)
        Dim dt As DataTable
        Dim Dt_Groups As DataTable

        Try

            ds.BeginTransaction()
            If SQL_Statement <> String.Empty Then 'Erst wenn kein SQL_Statement da ist kommt der SP zu Ausführung
                dt = ds.RunQuery(SQL_Statement)
                LogInfo("Import über SQL_Statement")

                LogInfo(SQL_Statement)

                If dt.Rows.Count > 0 Then
                    LogInfo("Abfrage für den Export liefert " & dt.Rows.Count & " Ergebnisse")

                    ' The mail is queued before the file is saved, and a failed save does not
                    ' affect it, because both helpers catch their own exceptions.
                    If Send_EMail = True Then EmailVersenden(ds, dt, executionContext)
                    ' The literal "SQLStatement" becomes the middle part of the generated file
                    ' name, e.g. Export_SQLStatement_<timestamp>.csv.
                    FileSpeichern(ds, dt, "SQLStatement")
                Else
                    LogInfo("Abfrage lieferte kein Ergebnis")
                End If

            Else 'Ausfühen über dnen Storedprocedure
                LogInfo("Abfrage über SP")
                ' Split keeps empty entries, so a trailing ";" yields an empty name that is also
                ' passed to ExcecuteProcedureQuery.
                Dim Procedures As String() = Name_StoredProcedures.ToString.Split(";"c)
                For Each ProcedureName As String In Procedures
                    ' Each procedure result is handled on its own. An empty table only logs a line
                    ' and moves on to the next name.
                    dt = ds.ExcecuteProcedureQuery(ProcedureName)
                    LogInfo("Import über StoredProcedure. Name der sp:" & ProcedureName)

                    If dt.Rows.Count > 0 Then
                        LogInfo("Abfrage für den Export liefert " & dt.Rows.Count & " Ergebnisse")

                        'Filtertabelle aufbereiten
                        If Name_StoredProcedureFilter <> String.Empty Then
                            LogInfo("Es gibt eine SP für die Filterdaten")
                            ' The filter procedure runs again for every procedure whose result has
                            ' rows.
                            Dt_Groups = ds.ExcecuteProcedureQuery(Name_StoredProcedureFilter)
                            LogInfo("Filtertabelle liefert " & Dt_Groups.Rows.Count & " Datensätze")
                            Try
                                ' Each group row selects a subset of dt and sends it by mail, to a
                                ' file, or both. One failing row stops the remaining rows of this
                                ' procedure, because the Try encloses the whole loop.
                                For Each ROW As DataRow In Dt_Groups.Rows

                                    ' DefaultView belongs to dt, so each RowFilter assignment
                                    ' replaces the previous group's filter instead of combining
                                    ' with it.
                                    Dim dv As DataView = dt.DefaultView
                                    ' Builds an equality filter on the column named in
                                    ' Group_Field, quoting the value and doubling embedded
                                    ' apostrophes, e.g. Group_Field "Mandant" with value "A'B"
                                    ' gives Mandant='A''B'.
                                    dv.RowFilter = ROW.Item("Group_Field") & "='" & ROW.Item("Group_Field_Value").ToString.Replace("'", "''") & "'"
                                    LogInfo("Rowfilter=" & dv.RowFilter)

                                    ' Compared late-bound against True, so the column must hold a
                                    ' value convertible to Boolean. Send_EMail is not consulted in
                                    ' this path.
                                    If ROW.Item("email") = True Then
                                        'Email schicken
                                        Email_SendTo = CStr(ROW("Adresse"))
                                        ' The assignment above overwrites the dependency property
                                        ' itself, so this address stays in effect for later
                                        ' groups, later procedures and later executions. ToTable
                                        ' copies only the filtered rows, so EmailVersenden sees
                                        ' just this group.
                                        LogInfo("Emailadresse geändert auf: " & Email_SendTo & " aufgrund Filtertabelle")
                                        EmailVersenden(ds, dv.ToTable(), executionContext)
                                    End If

                                    ' Same late-bound check for file output. Here Adresse is used
                                    ' as the target directory, not as a mail address.
                                    If ROW.Item("csv") = True Then
                                        'speichern als csv
                                        Save_Filepfad = ROW.Item("Adresse").ToString
                                        ' SaveFileName is read only when the filter table has that
                                        ' column. Otherwise, the name left by the previous group
                                        ' or the property setting remains.
                                        If Dt_Groups.Columns.Contains("SaveFileName") Then Save_FileName = ROW.Item("SaveFileName").ToString
                                        LogInfo("Speicherpfad wurde geändert auf: " & Save_Filepfad & "aufgrund Filtertabelle")
                                        ' When two groups resolve to the same directory and a
                                        ' fixed Save_FileName, the later group replaces the
                                        ' earlier file, because FileSpeichern deletes an existing
                                        ' file before writing.
                                        FileSpeichern(ds, dv.ToTable, ProcedureName)
                                    End If

                                Next

                            Catch ex As Exception
                                ' Logged with LogInfo and not rethrown, so the transaction is
                                ' still committed.
                                LogInfo("Fehler bei der Filterfunktion" & ex.Message)
                            End Try


                        Else

                            ' Unfiltered path. The whole table is mailed when Send_EMail is set
                            ' and is always handed to FileSpeichern, which skips on its own when
                            ' no usable directory is found.
                            If Send_EMail = True Then EmailVersenden(ds, dt, executionContext)
                            FileSpeichern(ds, dt, ProcedureName)
                        End If

                    Else
                        LogInfo("Abfrage lieferte kein Ergebnis")
                    End If
                Next

            End If



            ' Commits even when some mails or files failed, since those failures were already
            ' caught at a lower level.
            ds.CommitTransaction()


        Catch ex As Exception
            ' Reached only for failures outside the inner handlers, for example a failing query or
            ' a failing transaction call.
            ds.RollbackTransaction()
            LogError("Fehler beim Datenimport.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues one mail through FMCommon with the table as attachment, linked to the current
    ''' workflow's event row; it sends nothing itself. All errors are caught and logged with
    ''' LogInfo, so a failed mail never aborts the export.
    ''' </summary>
    Private Sub EmailVersenden(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal executionContext As ActivityExecutionContext)

        Try

            Dim hasEmailTo As Boolean = True
            Dim EmailTo As String = ""
            Dim EmailCC As String = ""
            Dim EmailBCC As String = ""


            ' One non-empty value among the three is enough. All three are then taken from the
            ' properties unchanged, and result columns are ignored.
            If Email_SendTo = String.Empty And Email_SendCC = String.Empty And Email_SendBCC = String.Empty Then
                hasEmailTo = False
            Else
                hasEmailTo = True
                EmailTo = Email_SendTo
                EmailCC = Email_SendCC
                EmailBCC = Email_SendBCC

            End If
            ' The sender comes from the app setting "MailFrom", with the given literal as
            ' fallback.
            Dim MailFrom As String = WorkflowHelper.GetAppSetting("MailFrom", "Datenexport@export.example")


            ' Only the first row is read, so recipients in later rows are ignored. Only an EmailTo
            ' column counts as a recipient; EmailCC or EmailBCC alone leave hasEmailTo false.
            If hasEmailTo = False Then
                If dt.Columns.Contains("EmailTo") Then
                    EmailTo = CStr(dt.Rows(0).Item("EmailTo"))
                    hasEmailTo = True
                End If

                If dt.Columns.Contains("EmailCC") Then
                    EmailCC = CStr(dt.Rows(0).Item("EmailCC"))
                End If

                If dt.Columns.Contains("EmailBCC") Then
                    EmailBCC = CStr(dt.Rows(0).Item("EmailBCC"))
                End If


            End If

            ' Without a recipient, no mail is queued and no error is raised.
            If hasEmailTo = False Then
                LogInfo("Es ist kein Emailempfänger angegeben")
                Return
            End If

            ' The attachment name ignores Save_FilenameMitDatum and always appends the X14
            ' timestamp and the format's extension.
            Dim TempFilename As String = "Export_" & FMCommon.ToX14Date(Now)
            ' Save_FileName replaces the "Export" prefix when set, e.g. "Report" with format csv
            ' gives "Report_" plus the timestamp plus ".csv".
            If Not String.IsNullOrEmpty(Save_FileName) Then
                TempFilename = Save_FileName & "_" & FMCommon.ToX14Date(Now)
            End If
            If Save_FileFormat = EnumSaveFormat.csv Then
                TempFilename &= ".csv"
            ElseIf Save_FileFormat = EnumSaveFormat.txt Then
                TempFilename &= ".txt"
            ElseIf Save_FileFormat = EnumSaveFormat.xml Then
                TempFilename &= ".xml"
            End If
            LogInfo("SaveFilename: " & TempFilename)

            ' Starts empty. For a format other than csv, txt or xml, this empty stream is attached
            ' as is.
            Dim TempFileStream As New MemoryStream()

            If Save_FileFormat = EnumSaveFormat.csv Then
                ' If the builder returns Nothing after a failure, the cast succeeds but setting
                ' Position throws. The outer Catch then logs it and no mail is queued.
                TempFileStream = CType(ExportCSVStream(ds, dt, TempFilename), MemoryStream)
                TempFileStream.Position = 0
            ElseIf Save_FileFormat = EnumSaveFormat.txt Then
                ' Tab-separated, as the saved txt file.
                TempFileStream = CType(ExportCSVStream(ds, dt, TempFilename, Spire.DataExport.TXT.TextExportType.Txt), MemoryStream)
                TempFileStream.Position = 0
            ElseIf Save_FileFormat = EnumSaveFormat.xml Then
                TempFileStream = CType(ExportXMLStream(ds, dt, TempFilename), MemoryStream)
                TempFileStream.Position = 0
            End If

            Dim contentText As String = "Exportmail"
            ' The running workflow's EventId locates the event row whose id and Wfid are written
            ' into the mail queue entry.
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            Dim EventRow As DataRow = PMClient.GetEventRow(ds, wf.EventId)
            ' Returns the queue id that links the parameters and attachment inserted below.
            ' AutoSend for the workflow's Bereich and SubBereich is passed as the last argument.
            Dim MailQueueId As Integer = FMCommon.InsertMail(ds, CInt(EventRow("id")), wf.EventId, EventRow("Wfid").ToString, EmailTo, EmailCC, EmailBCC, MailFrom, "", MailBetreff, MailVorlage, "", 0, PMClient.AutoSend(ds, wf.Bereich, wf.SubBereich))


            FMCommon.InsertMailParam(ds, MailQueueId, "text", contentText)
            ' MailText holds the log lines up to this point, so the success line logged below is
            ' not part of this mail.
            FMCommon.InsertMailParam(ds, MailQueueId, "Logging", MailText)
            If ShowTableInMail Then FMCommon.InsertMailParam(ds, MailQueueId, "table", dt.ToHTML)
            ' ToArray copies the whole buffer regardless of Position.
            FMCommon.InsertMailAttachment(ds, MailQueueId, TempFilename, TempFileStream.ToArray)
            LogInfo("EMail erfolgreich in der Datenbank angelegt")

        Catch ex As Exception
            LogInfo("Fehler beim Speichern der Email." & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Writes dt into the configured or row-supplied directory, naming the file from Save_FileName,
    ''' Save_FilenameMitDatum or the procedure name. When no path applies it only logs and returns,
    ''' and every error is caught and logged.
    ''' </summary>
    Private Sub FileSpeichern(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal NameStoredProcedureOrSQL As String)
        Try
            Dim evtRow As DataRow = PMClient.GetEventRow(ds, "tWorkflow.EventID")
            Dim SaveFilePath As String = Save_Filepfad
            ' A SavePath column overrides the property and is read from the first row only.
            If dt.Columns.Contains("SavePath") Then
                SaveFilePath = CStr(dt.Rows(0).Item("SavePath"))
            End If


            If SaveFilePath = String.Empty Then
                LogInfo("Es wurde kein Speicherpfad angegeben.")
                Exit Sub
            End If

            ' Directories are never created here; a missing one skips saving with a log line.
            If Directory.Exists(SaveFilePath) = False Then
                LogInfo("Speicherpfad nicht vorhanden --> wurde nicht gespeichert " & SaveFilePath)
                Exit Sub
            End If

            Dim TempFilename As String = ""

            ' Examples: procedure "p" with empty Save_FileName gives Export_p_<timestamp>.
            ' "Report" with Save_FilenameMitDatum "yyyy" gives "Report_" plus the four-digit year.
            ' "Report" alone stays "Report".
            If Save_FileName = String.Empty Then
                TempFilename = "Export_" & NameStoredProcedureOrSQL & "_" & FMCommon.ToX14Date(Now)
            ElseIf Save_FilenameMitDatum <> String.Empty Then
                TempFilename = Save_FileName & "_" & Now.ToString(Save_FilenameMitDatum)
            Else
                TempFilename = Save_FileName
            End If
            ' txt gets no extension here, because ExportTXTFileSave appends ".txt" itself.
            If Save_FileFormat = EnumSaveFormat.csv Then
                TempFilename &= ".csv"
            ElseIf Save_FileFormat = EnumSaveFormat.xml Then
                TempFilename &= ".xml"
            End If

            ' Joined with a backslash, so a directory ending in a backslash yields a doubled
            ' separator.
            Dim SaveFilePfadUndName As String = SaveFilePath & "\" & TempFilename

            'Vorhandenes File wenn Existrient löschen
            Try
                ' A failed delete is only logged, and the writer below still runs. For txt, the
                ' checked name lacks the ".txt" that ExportTXTFileSave appends.
                If File.Exists(SaveFilePfadUndName) Then
                    File.Delete(SaveFilePfadUndName)
                    LogInfo("Vorhandenes File erfolgreich gelöscht")
                End If
            Catch ex As Exception
                LogInfo("Vorhandenes File konnte nicht gelöscht werden " & SaveFilePfadUndName & "  " & ex.Message)
            End Try


            LogInfo("Pfad fürs Speichern:  " & SaveFilePath)
            LogInfo("SaveFilename: " & TempFilename)
            LogInfo("SaveFilePfad:" & SaveFilePfadUndName)
            LogInfo("Save_FileFormat" & Save_FileFormat)

            ' Each writer logs its own error and returns False, so only success is logged here.
            If Save_FileFormat = EnumSaveFormat.csv Then
                If ExportCSVFileSave(ds, dt, SaveFilePfadUndName) Then LogInfo("Speichern der CSV Datei war erfolgreich")
            ElseIf Save_FileFormat = EnumSaveFormat.txt Then
                If ExportTXTFileSave(ds, dt, SaveFilePfadUndName) Then LogInfo("Speichern der Txt Datei war erfolgreich")
            ElseIf Save_FileFormat = EnumSaveFormat.xml Then
                If ExportXMLFileSave(ds, dt, SaveFilePfadUndName) Then LogInfo("Speichern der XML Datei war erfolgreich")
            End If
        Catch ex As Exception
            LogInfo("Fehler beim Speichern des Files." & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a line of the form "yyyy.MM.dd HH:mm:ss, INFO: text" to MailText and writes the same
    ''' line to log4net at Debug level. Now is read twice, so the two timestamps can differ by a
    ''' second.
    ''' </summary>
    Private Sub LogInfo(s As String)
        MailText &= Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbNewLine
        Me.Log.Debug(Now.ToString("yyyy.MM.dd HH:mm:ss") & ", INFO: " & s & vbNewLine)
    End Sub
    ''' <summary>
    ''' Records only in MailText, with the exception's full ToString appended after the message
    ''' line.
    ''' </summary>
    Private Sub LogError(s As String, Optional ex As Exception = Nothing)
        MailText &= Now.ToString("yyyy.MM.dd HH:mm:ss") & ", ERROR: " & s & vbNewLine & If(ex Is Nothing, "", ex.ToString)
    End Sub

    ''' <summary>
    ''' Builds the e-mail attachment, CSV or (exportType Txt) tab-separated text, with the export
    ''' library's own settings. CsvExport_Delimiter, CsvExport_Quote and CsvExport_QuoteAll do
    ''' not apply, so the attachment can differ from the saved file. Returns Nothing on failure.
    ''' </summary>
    Private Function ExportCSVStream(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal FileName As String, Optional ByVal exportType As Spire.DataExport.TXT.TextExportType = Spire.DataExport.TXT.TextExportType.Csv) As Stream
        Try
            ' TXTExport builds both CSV and tab-separated text, chosen by ExportType below. The
            ' formats use culture de-DE, so a float of 1234.5 with "#,###,##0.00" renders as
            ' 1.234,50.
            Dim csvexp As New Spire.DataExport.TXT.TXTExport()
            csvexp.ActionAfterExport = Spire.DataExport.Common.ActionType.None
            csvexp.DataFormats.CultureName = "de-DE"
            'Specify Currency format
            csvexp.DataFormats.Currency = "#,###,##0.00"
            'Specify the DateTime format
            csvexp.DataFormats.DateTime = "yyyy-M-d H:mm"
            'Specify Float format and the minimum fraction digits
            csvexp.DataFormats.Float = "#,###,##0.00"
            'Specify Integer format and the minimum fraction digits
            csvexp.DataFormats.Integer = "#,###,##0"
            'Specify Time format
            csvexp.DataFormats.Time = "H:mm"
            csvexp.ExportType = exportType
            csvexp.DataSource = Spire.DataExport.Common.ExportSource.DataTable
            csvexp.DataTable = dt

            ' FileName is set even though the output goes only to the stream.
            csvexp.FileName = FileName

            Dim stream As New MemoryStream
            ' The stream is returned without rewinding; callers reset Position or use ToArray.
            csvexp.SaveToStream(stream)

            Return stream
        Catch ex As Exception
            LogInfo("Fehler beim Speichern der CSV-Datei(MemeoryStream)" & ex.Message)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' XML counterpart of ExportCSVStream, with the same culture and number formats. It logs and
    ''' returns Nothing on failure.
    ''' </summary>
    Private Function ExportXMLStream(ByVal m_ds As TORTERIODataSource, ByVal dt As DataTable, ByVal FileName As String) As Stream
        Try
            Dim xmlexp As New Spire.DataExport.XML.XMLExport()
            xmlexp.ActionAfterExport = Spire.DataExport.Common.ActionType.None
            xmlexp.DataFormats.CultureName = "de-DE"

            xmlexp.DataFormats.Currency = "#,###,##0.00"
            'Specify the DateTime format
            xmlexp.DataFormats.DateTime = "yyyy-M-d H:mm"
            'Specify Float format and the minimum fraction digits
            xmlexp.DataFormats.Float = "#,###,##0.00"
            'Specify Integer format and the minimum fraction digits
            xmlexp.DataFormats.Integer = "#,###,##0"
            'Specify Time format
            xmlexp.DataFormats.Time = "H:mm"
            xmlexp.DataSource = Spire.DataExport.Common.ExportSource.DataTable
            xmlexp.DataTable = dt
            xmlexp.FileName = FileName

            Dim stream As New MemoryStream
            xmlexp.SaveToStream(stream)

            Return stream

        Catch ex As Exception
            LogInfo("Fehler beim XML-Export(Stream) " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes a header line of column names, then one record per row, with CsvHelper in ISO-8859-1
    ''' encoding, applying the CsvExport_* properties. FileMode.Create overwrites an existing file.
    ''' </summary>
    Private Function ExportCSVFileSave(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal FileName As String) As Boolean
        Try

            ' Removes every "DI." from the full path, e.g. "...\DI.Save_FileName.csv" becomes
            ' "...\Save_FileName.csv".
            Using fs As New FileStream(FileName.ToString.Replace("DI.", ""), FileMode.Create)
                Using sr As New StreamWriter(fs, System.Text.Encoding.GetEncoding("ISO-8859-1"))

                    ' The nested Using blocks flush and close the CSV writer, the stream writer
                    ' and the file in reverse order on exit, including on exceptions.
                    Using csv As New CsvWriter(sr)

                        'one of the following depending on the delimiter used in the file
                        If CsvExport_Delimiter = "vbTab" Then
                            csv.Configuration.Delimiter = vbTab
                        Else
                            csv.Configuration.Delimiter = CsvExport_Delimiter
                        End If


                        'The quote character used
                        csv.Configuration.Quote = CChar(CsvExport_Quote)


                        'Whether or not to enclose every field with the 
                        'quote character
                        csv.Configuration.QuoteAllFields = CsvExport_QuoteAll

                        ' The header is written even when dt has no rows.
                        For Each Spalte As DataColumn In dt.Columns
                            csv.WriteField(Spalte.ColumnName)
                        Next
                        csv.NextRecord()

                        For Each Zeile As DataRow In dt.Rows


                            For i As Integer = 0 To dt.Columns.Count - 1
                                ' Values are passed as Object, so CsvHelper formats each one by
                                ' its runtime type, unlike the culture formats of the stream
                                ' builders.
                                csv.WriteField(Of Object)(Zeile(i))
                            Next

                            ' Write a terminator for the record.
                            csv.NextRecord()
                        Next
                    End Using

                End Using

            End Using

            Return True
        Catch ex As Exception
            LogInfo("Fehler beim Speichern der CSV-Datei " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tab-separated counterpart of ExportCSVFileSave. It writes through File.CreateText in UTF-8,
    ''' leaves the quote settings at CsvHelper's defaults, and appends ".txt" to the given name
    ''' after removing "DI.".
    ''' </summary>
    Private Function ExportTXTFileSave(ByVal ds As TORTERIODataSource, ByVal dt As DataTable, ByVal FileName As String) As Boolean
        Try
            Using w As StreamWriter = File.CreateText(FileName.ToString.Replace("DI.", "") & ".txt")
                Using csv As New CsvWriter(w)
                    csv.Configuration.Delimiter = vbTab

                    For Each Spalte As DataColumn In dt.Columns
                        csv.WriteField(Spalte.ColumnName)
                    Next
                    csv.NextRecord()

                    For Each Zeile As DataRow In dt.Rows


                        For i As Integer = 0 To dt.Columns.Count - 1
                            csv.WriteField(Of Object)(Zeile(i))
                        Next

                        ' Write a terminator for the record.
                        csv.NextRecord()
                    Next
                End Using
            End Using
            Return True
        Catch ex As Exception
            LogInfo("Fehler beim Speichern der CSV-Datei " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the XML file with the same culture and formats as ExportXMLStream. The path is used
    ''' unchanged, without the "DI." removal applied by the CSV and text writers.
    ''' </summary>
    Private Function ExportXMLFileSave(ByVal m_ds As TORTERIODataSource, ByVal dt As DataTable, ByVal FileName As String) As Boolean
        Try
            Dim xmlexp As New Spire.DataExport.XML.XMLExport()
            xmlexp.ActionAfterExport = Spire.DataExport.Common.ActionType.None
            xmlexp.DataFormats.CultureName = "de-DE"
            xmlexp.DataFormats.Currency = "#,###,##0.00"
            'Specify the DateTime format
            xmlexp.DataFormats.DateTime = "yyyy-M-d H:mm"
            'Specify Float format and the minimum fraction digits
            xmlexp.DataFormats.Float = "#,###,##0.00"
            'Specify Integer format and the minimum fraction digits
            xmlexp.DataFormats.Integer = "#,###,##0"
            'Specify Time format
            xmlexp.DataFormats.Time = "H:mm"
            xmlexp.DataSource = Spire.DataExport.Common.ExportSource.DataTable
            xmlexp.DataTable = dt
            xmlexp.FileName = FileName

            ' SaveToFile writes to the FileName assigned above; any failure is logged and reported
            ' as False.
            xmlexp.SaveToFile()
            Return True
        Catch ex As Exception
            LogInfo("Fehler beim XML-Export " & ex.Message)
            Return False
        End Try
    End Function
End Class
