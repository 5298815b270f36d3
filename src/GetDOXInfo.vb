' Loads one maintenance instance from the TORTERIO_DOX tables by its ID and hands its details to
' the running workflow. Execute joins the instance with its definition, PIDX entry, assignment,
' interval type and maintenance type. It copies the date, text and element fields into the
' workflow's TagData collection under short keys, and sets the PNR and Mail dependency properties
' from the reminder columns. Later activities read these results from TagData, or through bindings
' on PNR and Mail.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL
Imports System.Data.SqlDbType
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetDOXInfo
    Inherits Activity

    ''' <summary>
    ''' None of the three properties is registered with metadata, so they have no "" default and
    ''' read as Nothing until set. ID must be set before Execute runs, because Replace is called on
    ''' it when the query is built.
    ''' </summary>
    Public Shared IDProperty As DependencyProperty = DependencyProperty.Register("ID", GetType(String), GetType(GetDOXInfo))
    Public Shared PNRProperty As DependencyProperty = DependencyProperty.Register("PNR", GetType(String), GetType(GetDOXInfo))
    Public Shared MailProperty As DependencyProperty = DependencyProperty.Register("Mail", GetType(String), GetType(GetDOXInfo))

    Public Property [ID] As String
        Get
            Return GetValue(IDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(IDProperty, value)
        End Set
    End Property

    Public Property [PNR] As String
        Get
            Return GetValue(PNRProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PNRProperty, value)
        End Set
    End Property

    Public Property [Mail] As String
        Get
            Return GetValue(MailProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MailProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigService IsNot Nothing Then
            Dim _ds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            Dim _sql As String
            _sql = "select" & vbCrLf
            _sql &= "INS.DateStart,INS.DateLast,INS.DateMaintenance,INS.DateRemind,INS.RemindPNR,INS.RemindMail," & vbCrLf
            _sql &= "DEF.Name,DEF.Comment,DEF.[Description],DEF.[Type] AS MTType,MTYP.TypeName AS MTTypeText," & vbCrLf
            _sql &= "ASG.Intervall,ASG.IntervallType,ITYP.IntervallName AS IntervallTypeText," & vbCrLf
            _sql &= "PIDX.NAME AS ELName,PIDX.SERIALNR AS ELSerial,PIDX.AMOUNT AS ELAmount" & vbCrLf
            _sql &= "from TORTERIO_DOX.OT_MT_INSTANCES AS INS" & vbCrLf
            _sql &= "inner join TORTERIO_DOX.OT_MT_DEFINITIONS AS DEF ON INS.MT_ID = DEF.ID" & vbCrLf
            _sql &= "inner join TORTERIO_DOX.PIDX AS PIDX ON INS.[GUID] = PIDX.[UID]" & vbCrLf
            ' The assignment row matches either by element type or by HID, so one instance can
            ' produce more than one result row.
            _sql &= "inner join TORTERIO_DOX.OT_MT_ASSIGN AS ASG ON ASG.MT_ID=ins.MT_ID AND (ASG.[TYPE_ID] = PIDX.TYPEID OR ASG.HID = PIDX.HID)" & vbCrLf
            _sql &= "inner join TORTERIO_DOX.OT_MT_INTERVALLTYPES AS ITYP ON ASG.IntervallType = ITYP.ID" & vbCrLf
            _sql &= "inner join TORTERIO_DOX.OT_MT_TYPES AS MTYP ON DEF.[Type]=MTYP.ID" & vbCrLf
            _sql &= "where INS.ID='" & [ID].Replace("'", "''") & "'" & vbCrLf
            Dim _tab As DataTable = _ds.RunQuery(_sql)
            ' Results are taken only from exactly one row. If nothing matches, or the assignment
            ' join yields several rows, TagData, PNR and Mail are left untouched.
            If _tab.Rows.Count = 1 Then
                Dim _row As DataRow = _tab.Rows(0)
                Dim _bwf As Activity = WorkflowHelper.GetWorkflowFromContext(executionContext)
                If TypeOf _bwf Is IBaseWorkflowActivity Then
                    Dim _bwfa As IBaseWorkflowActivity = DirectCast(_bwf, IBaseWorkflowActivity)
                    ' The collection is created on first use and stored on the workflow. Keys
                    ' written below therefore overwrite values of the same name that earlier
                    ' activities put there.
                    If _bwfa.TagData Is Nothing Then
                        _bwfa.TagData = New System.Collections.Specialized.NameValueCollection()
                    End If
                    ' Each column goes through ToString, so NULL values become empty strings and
                    ' date columns are stored as text, not as dates.
                    _bwfa.TagData("startdt") = _row("DateStart").ToString()
                    _bwfa.TagData("lastdt") = _row("DateLast").ToString()
                    _bwfa.TagData("mtdt") = _row("DateMaintenance").ToString()
                    _bwfa.TagData("reminddt") = _row("DateRemind").ToString()
                    _bwfa.TagData("name") = _row("Name").ToString()
                    _bwfa.TagData("comment") = _row("Comment").ToString()
                    _bwfa.TagData("desc") = _row("Description").ToString()
                    _bwfa.TagData("typetext") = _row("MTTypeText").ToString()
                    _bwfa.TagData("intervall") = _row("Intervall").ToString()
                    _bwfa.TagData("intervalltype") = _row("IntervallTypeText").ToString()
                    _bwfa.TagData("elname") = _row("ELName").ToString()
                    _bwfa.TagData("snr") = _row("ELSerial").ToString()
                    _bwfa.TagData("count") = _row("ELAmount").ToString()
                End If
                ' These are set even when the workflow is not an IBaseWorkflowActivity. Like the
                ' TagData values they are stored via ToString, so a NULL RemindPNR or RemindMail
                ' becomes an empty string.
                [PNR] = _row("RemindPNR").ToString()
                [Mail] = _row("RemindMail").ToString()
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
