' Builds the Unterweisung report for the order whose id is the triggering event's sender id, and
' attaches it as a document through FMAuftragsverwaltung. Nothing happens unless both the
' configuration service and the workflow activity can be resolved, and the step always reports
' itself Closed.
Imports System.Workflow.ComponentModel
Imports System.Workflow.Activities
Imports System.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports TORTERIO.Common
Imports TORTERIO.Common.DataSource
Imports TORTERIO.BLL
<Serializable()> _
Public Class CreateUnterweisungBericht
    Inherits Activity

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If configService IsNot Nothing Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim wfActivity As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If wfActivity IsNot Nothing Then
                CreateUnterweisungReports(ds, wfActivity.EventSenderId)
            End If

        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Public Shared Sub CreateUnterweisungReports(ByVal ds As TORTERIODataSource, ByVal auftragId As Integer)
        ' The ReportsPath setting key is passed together with a Reports subfolder of the
        ' application directory, which keeps its trailing separator. The method is Shared, so code
        ' outside a workflow can call it with its own data source and order id.
        Dim savePath As String = WorkflowHelper.GetAppSetting("ReportsPath", System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Reports\"))

        TORTERIO.BLL.FMAuftragsverwaltung.CreateReportUnterweisungAndAppendAsDocument(ds, savePath, auftragId)
    End Sub
End Class
