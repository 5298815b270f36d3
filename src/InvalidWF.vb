' Reads all rows of q_invalid_persisted_wf from the "WFS" data source. It puts their count into
' the Betreff subject and writes their EventIds as an HTML line-break list into the workflow's tag
' data under "text". The tag data is written only when a workflow is found in the context.
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports log4net
Imports System.Collections.Specialized
Imports ADECommon
Imports XMLStructure
Imports TORTERIO.PM.Runtime
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CsvHelper
Imports Ionic.Zip
Imports System.Data.Common
Imports TORTERIO.BLL.Webservice
Imports System.Net.Http

<Serializable()> _
Partial Public Class InvalidWF
    Inherits Activity

    ''' <summary>
    ''' Registered without metadata, so Betreff has no default value until Execute sets it.
    ''' </summary>
    Public Shared BetreffProperty As DependencyProperty = DependencyProperty.Register("Betreff", GetType(System.String), GetType(InvalidWF))

    <System.ComponentModel.ReadOnlyAttribute(True)> _
    Public Property Betreff() As String
        Get
            Return CType(GetValue(BetreffProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BetreffProperty, value)
        End Set
    End Property

    <NonSerialized()> _
    Friend Log As ILog

    ''' <summary>
    ''' Filled only when a workflow is found. When it stays Nothing, the tag-data write below is
    ''' skipped.
    ''' </summary>
    <NonSerialized()> _
    Private m_TagData As NameValueCollection = Nothing
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cfs IsNot Nothing Then
            Dim ds As TORTERIODataSource = cfs.GetOrCreateDatasource("WFS")

            Log = LogManager.GetLogger(GetType(Wartung))
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wf IsNot Nothing Then
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            Dim sql As String = ""

            sql = "select * from q_invalid_persisted_wf" & vbCrLf

            Dim dt As DataTable = ds.RunQuery(sql)

            ' With three rows, for example, the subject ends in "(3 fehlerhafte Workflows)".
            Me.Betreff = "RKV-View Prozessmanagement (" & dt.Rows.Count.ToString + " fehlerhafte Workflows)"

            Dim text As String = ""
            For Each dr As DataRow In dt.Rows
                ' Each EventId is followed by "<br>", so EventIds 12 and 15 produce
                ' "12<br>15<br>".
                text = text + dr("EventId").ToString + "<br>"
            Next

            If m_TagData IsNot Nothing Then
                ' Replaces any existing "text" entry in the tag data.
                m_TagData.Item("text") = text
            End If

        End If

        ' Returns Closed whether or not a data source or workflow was found.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
