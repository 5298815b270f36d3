Imports System.Workflow.ComponentModel
Imports System.ComponentModel.Design
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
Public Class WartungSchliessen
Inherits Activity

	''' <summary>
	''' Not serialized, so it is refilled from the workflow's event parameter on each Execute
	''' instead of being restored after persistence.
	''' </summary>
	<NonSerialized()> Private m_Param As TORTERIO.BLL.WIMaintain



	Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

		Dim oConfig = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		If oConfig Is Nothing = False Then

			Dim oDataSource = oConfig.GetOrCreateDatasource("FM")

			Dim wiHelper As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
			If Not wiHelper Is Nothing Then
				' Reloading first makes the cast below read the current maintenance item; a
				' parameter of another type makes DirectCast throw.
				WorkflowHelper.ReloadEventParam(executionContext)
				m_Param = DirectCast(WorkflowHelper.GetParamFromWorkflow(CType(wiHelper, Activity)), TORTERIO.BLL.WIMaintain)
			End If

			If Not m_Param Is Nothing Then
				DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.CloseMaintainInstance(oDataSource, m_Param.ID, True, False, Nothing, Nothing, -1)
			End If
		End If

		' Closed is returned in every path, including when no configuration service or parameter
		' was found.
		Return ActivityExecutionStatus.Closed

	End Function

End Class
