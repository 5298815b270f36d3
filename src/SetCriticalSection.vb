' Stores the configured CriticalSection value on the current event in the "FM" data source, keyed
' by the workflow's EventId. Execute writes only when the workflow implements
' IBaseWorkflowActivity and a DefaultConfigurationService is available. Otherwise it does nothing,
' and in every case it reports itself closed.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure

<Serializable()> Public Class SetCriticalSection
    Inherits Activity

    Public Shared CriticalSectionProperty As DependencyProperty = DependencyProperty.Register("CriticalSection", GetType(PM.Runtime.ClientInterface.CriticalSections), GetType(SetCriticalSection))
    Public Property CriticalSection() As PM.Runtime.ClientInterface.CriticalSections
        Get
            Return CType(GetValue(CriticalSectionProperty), PM.Runtime.ClientInterface.CriticalSections)
        End Get
        Set(ByVal value As PM.Runtime.ClientInterface.CriticalSections)
            SetValue(CriticalSectionProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim workflow As Activity = WorkflowHelper.GetWorkflowFromContext(executionContext)
        If TypeOf workflow Is IBaseWorkflowActivity Then
            Dim ci = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
            If ci IsNot Nothing Then
                Dim ds = ci.GetOrCreateDatasource("FM")
                ' The workflow is cast again here because the outer check only tested its type,
                ' and EventId belongs to the interface, not to Activity.
                Runtime.ClientInterface.ServerInterfaceDBLayer.SetEventCriticalSection(ds, CType(workflow, IBaseWorkflowActivity).EventId, CriticalSection)
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
