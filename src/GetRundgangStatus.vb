' Workflow activity that reads the status of one Rundgang into the workflow's tag data. The
' Rundgang is looked up by the workflow's EventSenderId parsed as a GUID. STATUSNUM of the first
' matching row is written under the key STATUSNUM.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Compiler
Imports System.Linq
Imports TORTERIO.XMLStructure
Imports System.Collections.Specialized
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports Begehung.Core

<Serializable()>
Public Class GetRundgangStatus
    Inherits Activity

#Region "Private Member"
    <NonSerialized()>
    Private m_TagData As NameValueCollection = Nothing

#End Region
    Sub New()



    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then
            ' Get Datasource
            Dim dataSource As TORTERIODataSource = configurationService.GetOrCreateDatasource("FM")
            ' Get Workflowparams
            Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not workflow Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
            End If

            ' EventSenderId must be GUID text, and a workflow must have been found, or this line
            ' throws.
            Dim dt As DataTable = DBLayer.SelectRundgang(dataSource, New Guid(workflow.EventSenderId))
            ' If no Rundgang row is found, the tag data stays unchanged.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                ' The written value lands in the collection returned by GetTagDataFromWorkflow;
                ' the NameValueCollection stores it as a string.
                m_TagData("STATUSNUM") = dr("STATUSNUM")
            End If


        End If
        Return ActivityExecutionStatus.Closed

    End Function

End Class
