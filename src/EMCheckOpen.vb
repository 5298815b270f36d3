' Workflow activity that starts an Energiemanagement ExterneEingabe event for each open EBB of the
' year in the workflow parameter. Each event is keyed by EBB_ID and carries the year, that ID and
' this activity's Level. At Level 3 it also creates an EventCreator event for the following year.
' The parameter and tag data are read from the workflow before the open EBBs are queried.
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure

<Serializable()>
Public Class EMCheckOpen
    Inherits System.Workflow.ComponentModel.Activity

#Region "Dependency Properties"
    ''' <summary>
    ''' Registering Level as a dependency property lets the workflow definition set or bind it per
    ''' activity instance.
    ''' </summary>
    Public Shared LevelProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Level", GetType(Integer), GetType(EMCheckOpen))
#End Region

#Region "Private Member"
    <NonSerialized()>
    Private m_Param As TORTERIO.BLL.EMExtEParam

    <NonSerialized()>
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing
#End Region
    Public Property Level() As Integer
        Get
            Return CType(Me.GetValue(LevelProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(LevelProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim configurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If Not configurationService Is Nothing Then
            Dim dataSource As TORTERIODataSource = configurationService.GetOrCreateDatasource("FM")
            Dim workflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not workflow Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(workflow)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
            End If
            ' m_Param is set only when a workflow was found; without one, reading Year fails.
            Dim DT As DataTable = TORTERIO.BLL.FMEnergieExterne.SelectOpenEBBs(dataSource, m_Param.Year)
            For Each DR As DataRow In DT.Rows
                ' Rows without an EBB_ID are skipped, so no event is keyed by a null sender.
                If Not IsDBNull(DR("EBB_ID")) Then
                    Dim extEParam As EMExtEParam = New EMExtEParam(m_Param.Year, DR("EBB_ID"), Level)

                    TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(dataSource, "Energiemanagement", "ExterneEingabe", DR("EBB_ID"), extEParam, 0)
                End If
            Next

            ' Example: with Year Y at Level 3, the extra event is sent by Y + 1 and carries ID 0
            ' and Level 0.
            If Level = 3 Then
                Dim extEParam As EMExtEParam = New EMExtEParam(m_Param.Year + 1, 0, 0)
                TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEvent(dataSource, "EnergiemanagementExterneEingabe", "EventCreator", extEParam.Year, extEParam, 0)
            End If

        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function

End Class
