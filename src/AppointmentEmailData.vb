Imports System.Collections.Specialized
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.PM.Runtime.ClientInterface.PMEMail
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports PMRuntime.ClientInterface
Imports RKVView.BLL
Imports RKVView.BLL.WebApiBase
Imports System.Linq

''' <summary>
''' Workflow activity that loads one appointment by its ID and adds the appointment's columns, plus
''' a joined list of its service names, to the tag data collection taken from the enclosing
''' workflow.
''' </summary>
<Serializable()> _
Public Class AppointmentEmailData
    Inherits Activity

#Region "Properties"

    ''' <summary>
    ''' Registered with the workflow runtime, so AppointmentID is stored through GetValue and
    ''' SetValue instead of a plain backing field.
    ''' </summary>
    Public Shared AppointmentIDProperty As DependencyProperty = DependencyProperty.Register("AppointmentID", GetType(String), GetType(AppointmentEmailData))

    Public Property AppointmentID() As String
        Get
            Return MyBase.GetValue(AppointmentIDProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AppointmentIDProperty, value)
        End Set
    End Property

#End Region

#Region " Fields "
    ''' <summary>
    ''' These fields are left out when the activity is serialized, and Execute fills them again from
    ''' the workflow.
    ''' </summary>
    <NonSerialized()> _
    Private m_Param As Appointment
    <NonSerialized()> _
    Private m_TagData As NameValueCollection = Nothing
    <NonSerialized()> _
    Friend Log As log4net.ILog
#End Region


#Region "Methods"

    ''' <summary>
    ''' Runs synchronously and returns Closed in every case. Without a DefaultConfigurationService
    ''' it queries nothing and changes no tag data.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfgService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If cfgService IsNot Nothing Then
            Dim ds As TORTERIODataSource = cfgService.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(AppointmentEmailData))

            Dim wfa As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wfa IsNot Nothing Then
                ' Event parameters are reloaded before the param and tag data are read, so both
                ' reads see the reloaded state.
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(CType(wfa, Activity))
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(CType(wfa, Activity))

            End If

            ' The cross apply splits LEISTUNGEN on ';', so an appointment whose LEISTUNGEN is
            ' "3;7" gives two rows. They share every appointment column and differ in
            ' NameDerLeistung. start and end are built from style 104 (dd.mm.yyyy) plus the first
            ' five characters of style 114 (hh:mi).
            Dim strSql As String = "select point.*, room.ItemName, firm.Firma as [teilnehmer_firma_name],l.NameDerLeistung,auf.DisplayName as variante_name, convert(nvarchar,point.starttime,104) + ' ' + LEFT(convert(nvarchar,point.starttime,114),5) as start, convert(nvarchar,point.endtime,104) + ' ' + LEFT(convert(nvarchar,point.endtime,114),5) as [end]" & vbNewLine
            strSql &= "from T_TP_ITEMS_POINTS as point" & vbNewLine
            strSql &= "inner join T_TP_ITEMS as room on point.ItemRefID = room.AutoID" & vbNewLine
            strSql &= "left join T_TP_AUFSTELLUNGSVARIANTEN as auf on point.VARIANTE = auf.AutoID" & vbNewLine
            strSql &= "left join T_FIRMENVERWALTUNG as firm on point.TEILNEHMER_FIRMA = firm.AutoId" & vbNewLine
            strSql &= "cross apply dbo.spSplitString(point.LEISTUNGEN,';') as leist" & vbNewLine
            strSql &= "left join T_TP_ITEMS_LEISTUNG as l on leist.PNR = l.AutoId" & vbNewLine
            strSql &= "where point.AutoID = @appointmentid"

            Dim dt As DataTable = ds.RunQuery(strSql, New Data.Common.DbParameter() {ds.GetNewParameter("@appointmentid", AppointmentID)})
            ' Tag data is filled only when the workflow supplied a collection and at least one row
            ' came back. Otherwise it stays as it was.
            If m_TagData IsNot Nothing AndAlso dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Column names are lowercased and taken from the first row only, since the other
                ' rows differ only in service columns. Keys already in the tag data are skipped,
                ' so existing workflow values win.
                For Each dc As DataColumn In dt.Columns
                    If Not m_TagData.AllKeys.Contains(dc.ColumnName.ToLower) Then
                        m_TagData.Add(dc.ColumnName.ToLower, dt.Rows(0)(dc).ToString)
                    End If
                Next

                ' Service names from every row are joined with newlines, and TrimEnd strips the
                ' trailing CR/LF. For example, rows "Beamer" and "Catering" give "Beamer" newline
                ' "Catering". Unlike the column values, leistungen_gesamt overwrites any existing
                ' entry.
                Dim leistungen As String = ""
                For Each dr As DataRow In dt.Rows
                    leistungen &= dr("NameDerLeistung").ToString & vbNewLine
                Next
                leistungen = leistungen.TrimEnd(vbNewLine.ToCharArray)
                m_TagData.Item("leistungen_gesamt") = leistungen
            End If

        End If

        Return ActivityExecutionStatus.Closed
    End Function

#End Region

End Class
