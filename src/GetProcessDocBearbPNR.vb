' Workflow activity that finds four personnel numbers for the process document that raised the
' current workflow event: the processor, the project lead, the assignee and the object assignee.
' Each result goes into its own dependency property so later activities can bind to it. Execute
' takes the "FM" data source from the DefaultConfigurationService and finds the owning workflow
' through WorkflowHelper. It refreshes the workflow's event parameters, caches its parameters and
' tag data, and then queries by the workflow's EventSenderId.
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel
Imports System.Collections.Specialized

<Serializable()> _
Public Class GetProcessDocBearbPNR
    Inherits System.Workflow.ComponentModel.Activity

#Region " Dependency Properties "

    Public Shared PNRProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("PNR", GetType(System.String), GetType(GetProcessDocBearbPNR))
    Public Shared ProjektleiterPNRProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ProjektleiterPNR", GetType(System.String), GetType(GetProcessDocBearbPNR))
    Public Shared AssignedPNRProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AssignedPNR", GetType(System.String), GetType(GetProcessDocBearbPNR))
    Public Shared ObjectAssignedPNRProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ObjectAssignedPNR", GetType(System.String), GetType(GetProcessDocBearbPNR))

    ''' <summary>
    ''' Parameters of the owning workflow, set in Execute. NonSerialized keeps this field out of the
    ''' persisted activity state.
    ''' </summary>
    <NonSerialized()> Private m_Param As TORTERIO.BLL.PM.Parameters.Termin

    ''' <summary>
    ''' Tag data of the owning workflow, also excluded from serialization. It stays Nothing until
    ''' Execute finds a workflow.
    ''' </summary>
    <NonSerialized()> Private m_TagData As NameValueCollection = Nothing

#End Region

#Region " Properties "

    Public Property PNR() As System.String
        Get
            Return CType(MyBase.GetValue(GetProcessDocBearbPNR.PNRProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetProcessDocBearbPNR.PNRProperty, value)
        End Set
    End Property

    Public Property ProjektleiterPNR() As System.String
        Get
            Return CType(MyBase.GetValue(GetProcessDocBearbPNR.ProjektleiterPNRProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetProcessDocBearbPNR.ProjektleiterPNRProperty, value)
        End Set
    End Property

    Public Property AssignedPNR() As System.String
        Get
            Return CType(MyBase.GetValue(GetProcessDocBearbPNR.AssignedPNRProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetProcessDocBearbPNR.AssignedPNRProperty, value)
        End Set
    End Property

    Public Property ObjectAssignedPNR() As System.String
        Get
            Return CType(MyBase.GetValue(GetProcessDocBearbPNR.ObjectAssignedPNRProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetProcessDocBearbPNR.ObjectAssignedPNRProperty, value)
        End Set
    End Property

#End Region

    ' Activity overrides ...
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' Without this service all lookups are skipped and the four properties keep their previous
        ' values.
        Dim defaultConfigurationService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If defaultConfigurationService IsNot Nothing Then

            Dim ds As XMLStructure.TORTERIODataSource = defaultConfigurationService.GetOrCreateDatasource("FM")

            Dim wfa As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            If Not wfa Is Nothing Then

                ' This runs only when the context yields a workflow. The event parameters are
                ' reloaded before m_Param and m_TagData are read from it.
                WorkflowHelper.ReloadEventParam(executionContext)

                m_Param = WorkflowHelper.GetParamFromWorkflow(wfa)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wfa)

            End If

            ' All four lookups use the same data source and the workflow's EventSenderId as key,
            ' and each one fills a single output property.
            PNR = TORTERIO.BLL.FMCommon.GetProcessDocBearb(ds, wfa.EventSenderId)
            ProjektleiterPNR = TORTERIO.BLL.FMCommon.GetProcessDocProjektleiter(ds, wfa.EventSenderId)
            AssignedPNR = TORTERIO.BLL.FMCommon.GetProcessDocAssigned(ds, wfa.EventSenderId)
            ObjectAssignedPNR = TORTERIO.BLL.FMCommon.GetProcessDocObjAssigned(ds, wfa.EventSenderId)


        End If

        ' The activity always returns Closed, so the workflow moves on right after the lookups.
        Return Workflow.ComponentModel.ActivityExecutionStatus.Closed

    End Function

End Class
