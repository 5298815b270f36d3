' Stand-in for Windows Workflow Foundation 3 (System.Workflow.Activities): the sequence and
' workflow root activities, the event-activity contract and the code condition.
Imports System.Workflow.ComponentModel

Namespace System.Workflow.Activities

    Public Interface IEventActivity
        ReadOnly Property QueueName As IComparable
        Sub Subscribe(parentContext As ActivityExecutionContext, parentEventHandler As IActivityEventListener(Of QueueEventArgs))
        Sub Unsubscribe(parentContext As ActivityExecutionContext, parentEventHandler As IActivityEventListener(Of QueueEventArgs))
    End Interface

    ''' <summary>Runs its enabled children one after the other and closes after the last.</summary>
    <Serializable>
    Public Class SequenceActivity
        Inherits CompositeActivity
        Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Protected Friend Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Return If(RunNext(executionContext, 0), ActivityExecutionStatus.Executing, ActivityExecutionStatus.Closed)
        End Function

        Private Function RunNext(executionContext As ActivityExecutionContext, index As Integer) As Boolean
            Dim children = EnabledActivities
            If index >= children.Count OrElse ExecutionStatus <> ActivityExecutionStatus.Executing Then Return False
            children(index).RegisterForStatusChange(ClosedEvent, Me)
            executionContext.ExecuteActivity(children(index))
            Return True
        End Function

        Private Sub OnEvent(sender As Object, e As ActivityExecutionStatusChangedEventArgs) Implements IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs).OnEvent
            Dim executionContext = DirectCast(sender, ActivityExecutionContext)
            e.Activity.UnregisterForStatusChange(ClosedEvent, Me)
            If Not RunNext(executionContext, EnabledActivities.IndexOf(e.Activity) + 1) Then executionContext.CloseActivity()
        End Sub

        Protected Friend Overrides Function Cancel(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Dim running = EnabledActivities.FirstOrDefault(Function(a) a.ExecutionStatus = ActivityExecutionStatus.Executing)
            If running Is Nothing Then Return ActivityExecutionStatus.Closed
            executionContext.CancelActivity(running)
            Return ActivityExecutionStatus.Canceling
        End Function
    End Class

    ''' <summary>
    ''' Only constructors here; the library's sequential workflow also has Initialized and Completed
    ''' events and a DynamicUpdateCondition, which this stub leaves out.
    ''' </summary>
    <Serializable>
    Public Class SequentialWorkflowActivity
        Inherits SequenceActivity

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>Plain root for state-machine workflows: it has no states here and closes at once.</summary>
    <Serializable>
    Public Class StateMachineWorkflowActivity
        Inherits CompositeActivity

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class ConditionalEventArgs
        Inherits EventArgs
        Public Property Result As Boolean
    End Class

    ''' <summary>A condition answered by the handlers of its Condition event.</summary>
    <Serializable>
    Public Class CodeCondition
        Inherits ActivityCondition

        Public Event Condition As EventHandler(Of ConditionalEventArgs)

        Public Overrides Function Evaluate(activity As Activity, provider As IServiceProvider) As Boolean
            Dim e As New ConditionalEventArgs()
            RaiseEvent Condition(activity, e)
            Return e.Result
        End Function
    End Class

End Namespace
