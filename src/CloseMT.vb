' Closes the maintenance instance whose ID is carried in the workflow parameter, after the
' parameter and tag data have been loaded from the workflow.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports log4net
Imports TORTERIO.PM.Interface
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class CloseMT
    Inherits Activity

    <NonSerialized()> Private m_Param As TORTERIO.BLL.WIMaintain
    <NonSerialized()> Private m_TagData As Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(Of DefaultConfigurationService)()
        If configService IsNot Nothing Then
            'Get DataSource
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            Dim Log As ILog = LogManager.GetLogger(GetType(PM.TelvinorWorkflows.Wartung))
            'Get Workflow
            Dim basicWorkflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            If basicWorkflow IsNot Nothing Then
                'Get cloned WI and TagData from Workflow
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(basicWorkflow)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(basicWorkflow)
            End If
            ' Unlike the call in CheckEmailAnswer, the ID comes from the parameter and the call
            ' passes False and the current time instead of True and Nothing.
            DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.CloseMaintainInstance(ds, m_Param.ID, False, False, Now, Nothing, -1)
        End If

        Return ActivityExecutionStatus.Closed

    End Function

End Class
