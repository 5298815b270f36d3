' Ensures that an event exists for the configured Bereich, SubBereich and SenderId, and creates
' one when none is found. The three values are dependency properties, so the workflow definition
' can set or bind them, and Execute reads them through the wrapper properties. The activity
' returns Closed in every case.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports TORTERIO.PM.Interface
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel.Compiler

<Serializable()>
Public Class CheckEvent
    Inherits Activity

    ''' <summary>
    ''' Each registration name matches its wrapper property, and the value type is String with
    ''' CheckEvent as owner.
    ''' </summary>
    Public Shared BereichProperty As DependencyProperty = DependencyProperty.Register("Bereich", GetType(System.String), GetType(CheckEvent))
    Public Shared SubBereichProperty As DependencyProperty = DependencyProperty.Register("SubBereich", GetType(System.String), GetType(CheckEvent))
    Public Shared SenderIdProperty As DependencyProperty = DependencyProperty.Register("SenderId", GetType(System.String), GetType(CheckEvent))

    Public Property Bereich() As String
        Get
            Return CStr(MyBase.GetValue(BereichProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BereichProperty, value)
        End Set
    End Property

    Public Property SubBereich() As String
        Get
            Return CStr(MyBase.GetValue(SubBereichProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(SubBereichProperty, value)
        End Set
    End Property

    Public Property SenderId() As String
        Get
            Return CStr(MyBase.GetValue(SenderIdProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(SenderIdProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(Of DefaultConfigurationService)()
        If configService IsNot Nothing Then
            'Get DataSource
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
            Dim basicWorkflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            Dim events = PM.Runtime.ClientInterface.PMClient.GetEvents(ds, Bereich, SubBereich, SenderId)
            ' A null result and an empty result both count as "no event".
            If events Is Nothing OrElse events.Count = 0 Then
                ' The new event uses the fixed values "System", "Mail" and "PM" rather than this
                ' activity's Bereich and SubBereich. Its creator is the workflow's CreateUserId.
                PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(ds, "System", "Mail", "PM", Nothing, basicWorkflow.CreateUserId)
            End If

        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
