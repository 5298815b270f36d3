' Workflow activity that sets the element named by the workflow's EventSenderId to the deleted
' state, recording the workflow's creating user as the one making the change. The workflow is
' taken from the execution context, and its event parameter is reloaded and stored before the
' update. The activity closes right after this single update.
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting

Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core

<Serializable()>
Public Class DOXElementdeaktivieren
    Inherits Activity

#Region "Private Member"
    <NonSerialized>
    Private m_Param As DateTime
#End Region

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then
            Dim dataSource As TORTERIODataSource = configurationService.GetOrCreateDatasource("FM")

            ' Get Workflowparams
            Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not workflow Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(workflow)
            End If

            ' This line needs a workflow; if GetWorkflowFromContext returned Nothing, the call
            ' fails here.
            DataElements.UpdateElementState(dataSource, workflow.EventSenderId, PIDXEntryState.deleted, workflow.CreateUserId)

        End If
        Return ActivityExecutionStatus.Closed

    End Function

End Class
