' Stand-in for Windows Workflow Foundation 3 (System.Workflow.Runtime and .Hosting): the runtime
' that holds the host's services and runs a workflow to its end, workflow queues and timer
' subscriptions. Runs on Mono, where the real WF3 does not.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.Runtime.Hosting

Namespace System.Workflow.Runtime

    Public Class ServicesExceptionNotHandledEventArgs
        Inherits EventArgs
        Private ReadOnly m_Exception As Exception
        Private ReadOnly m_InstanceId As Guid

        Friend Sub New(exception As Exception, instanceId As Guid)
            m_Exception = exception
            m_InstanceId = instanceId
        End Sub

        Public ReadOnly Property Exception As Exception
            Get
                Return m_Exception
            End Get
        End Property

        Public ReadOnly Property WorkflowInstanceId As Guid
            Get
                Return m_InstanceId
            End Get
        End Property
    End Class

    Public Class WorkflowValidationFailedException
        Inherits Exception
        Private ReadOnly m_Errors As ValidationErrorCollection

        Public Sub New(message As String, errors As ValidationErrorCollection)
            MyBase.New(message & " " & String.Join("; ", errors.Select(Function(e) e.ErrorNumber & ": " & e.ErrorText)))
            m_Errors = errors
        End Sub

        Public ReadOnly Property Errors As ValidationErrorCollection
            Get
                Return m_Errors
            End Get
        End Property
    End Class

    ''' <summary>Holds the host's services; creates workflow instances and runs them.</summary>
    Public Class WorkflowRuntime
        Implements IServiceProvider, IDisposable

        Private ReadOnly m_Services As New List(Of Object)
        Private m_Started As Boolean

        Public Event ServicesExceptionNotHandled As EventHandler(Of ServicesExceptionNotHandledEventArgs)

        Public Sub AddService(service As Object)
            If service Is Nothing Then Throw New ArgumentNullException("service")
            m_Services.Add(service)
            Dim runtimeService = TryCast(service, WorkflowRuntimeService)
            If runtimeService IsNot Nothing Then
                runtimeService.SetRuntime(Me)
                If m_Started Then runtimeService.Start()
            End If
        End Sub

        ''' <summary>
        ''' A service that was never added, or a null argument, is silently ignored here, whereas
        ''' the real WF3 runtime throws for both. The removed service is also not stopped.
        ''' </summary>
        Public Sub RemoveService(service As Object)
            m_Services.Remove(service)
        End Sub

        ''' <summary>
        ''' Returns the first registered service of that type, or Nothing if there is none; the real
        ''' WF3 runtime throws InvalidOperationException when more than one registered service
        ''' matches the type, but this stub quietly picks the earliest one added.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return m_Services.FirstOrDefault(Function(s) serviceType.IsInstanceOfType(s))
        End Function

        Public Function GetService(Of T)() As T
            Return CType(GetService(GetType(T)), T)
        End Function

        Public ReadOnly Property IsStarted As Boolean
            Get
                Return m_Started
            End Get
        End Property

        Public Sub StartRuntime()
            If m_Started Then Return
            m_Started = True
            For Each service In m_Services.OfType(Of WorkflowRuntimeService)().ToList()
                service.Start()
            Next
        End Sub

        Public Sub StopRuntime()
            If Not m_Started Then Return
            m_Started = False
            For Each service In m_Services.OfType(Of WorkflowRuntimeService)().ToList()
                service.Stop()
            Next
        End Sub

        Public Function CreateWorkflow(workflowType As Type) As WorkflowInstance
            Return CreateWorkflow(DirectCast(Activator.CreateInstance(workflowType), Activity))
        End Function

        ''' <summary>
        ''' Stand-in for the runtime's own compilation of a workflow definition: the host hands in
        ''' the root activity it built. Every activity of the tree is validated by the validator its
        ''' class names (ActivityValidatorAttribute) before the instance is created.
        ''' </summary>
        Public Function CreateWorkflow(workflowDefinition As Activity) As WorkflowInstance
            Dim errors As New ValidationErrorCollection()
            Validate(workflowDefinition, New ValidationManager(Me), errors)
            If errors.Any(Function(e) Not e.IsWarning) Then Throw New WorkflowValidationFailedException("The workflow failed validation.", errors)
            Return New WorkflowInstance(Me, workflowDefinition)
        End Function

        Private Shared Sub Validate(activity As Activity, manager As ValidationManager, errors As ValidationErrorCollection)
            For Each validator In manager.GetValidators(activity.GetType())
                For Each e As ValidationError In validator.Validate(manager, activity)
                    errors.Add(e)
                Next
            Next
            Dim composite = TryCast(activity, CompositeActivity)
            If composite IsNot Nothing Then
                For Each child As Activity In composite.EnabledActivities
                    Validate(child, manager, errors)
                Next
            End If
        End Sub

        Friend Sub RaiseServicesExceptionNotHandled(exception As Exception, instanceId As Guid)
            RaiseEvent ServicesExceptionNotHandled(Me, New ServicesExceptionNotHandledEventArgs(exception, instanceId))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopRuntime()
        End Sub
    End Class

    Public NotInheritable Class WorkflowInstance
        Private ReadOnly m_Runtime As WorkflowRuntime
        Private ReadOnly m_Root As Activity
        Private ReadOnly m_InstanceId As Guid = Guid.NewGuid()

        Friend Sub New(runtime As WorkflowRuntime, root As Activity)
            m_Runtime = runtime
            m_Root = root
        End Sub

        Public ReadOnly Property InstanceId As Guid
            Get
                Return m_InstanceId
            End Get
        End Property

        Public ReadOnly Property WorkflowRuntime As WorkflowRuntime
            Get
                Return m_Runtime
            End Get
        End Property

        Public Function GetWorkflowDefinition() As Activity
            Return m_Root
        End Function

        ''' <summary>Runs the workflow on the calling thread until its root has closed.</summary>
        Public Sub Start()
            If Not m_Runtime.IsStarted Then m_Runtime.StartRuntime()
            ' The real WF3 Start hands the instance to the scheduler service and returns at once.
            ' Here the executor runs the whole workflow before Start returns, so any exception it
            ' lets escape reaches the caller directly.
            Call New WorkflowExecutor(m_Runtime, m_Root, m_InstanceId).Run()
        End Sub
    End Class

    Public Class WorkflowQueue
        Private ReadOnly m_QueueName As IComparable
        Private ReadOnly m_Items As New Queue(Of Object)
        Private ReadOnly m_Listeners As New List(Of IActivityEventListener(Of QueueEventArgs))
        Private ReadOnly m_Executor As WorkflowExecutor

        Friend Sub New(queueName As IComparable, executor As WorkflowExecutor)
            m_QueueName = queueName
            m_Executor = executor
        End Sub

        Public ReadOnly Property QueueName As IComparable
            Get
                Return m_QueueName
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function Dequeue() As Object
            Return m_Items.Dequeue()
        End Function

        Public Function Peek() As Object
            Return m_Items.Peek()
        End Function

        ''' <summary>Adds an item and schedules each registered listener's OnEvent.</summary>
        Public Sub Enqueue(item As Object)
            m_Items.Enqueue(item)
            For Each listener In m_Listeners.ToList()
                Dim target As Activity = If(TryCast(listener, Activity), m_Executor.Root)
                m_Executor.Schedule(Sub() listener.OnEvent(New ActivityExecutionContext(target, m_Executor), New QueueEventArgs(m_QueueName)))
            Next
        End Sub

        Public Sub RegisterForQueueItemAvailable(eventListener As IActivityEventListener(Of QueueEventArgs))
            m_Listeners.Add(eventListener)
        End Sub

        Public Sub RegisterForQueueItemAvailable(eventListener As IActivityEventListener(Of QueueEventArgs), subscriberQualifiedName As String)
            m_Listeners.Add(eventListener)
        End Sub

        Public Sub UnregisterForQueueItemAvailable(eventListener As IActivityEventListener(Of QueueEventArgs))
            m_Listeners.Remove(eventListener)
        End Sub
    End Class

    Public Class WorkflowQueuingService
        Private ReadOnly m_Queues As New Dictionary(Of IComparable, WorkflowQueue)
        Private ReadOnly m_Executor As WorkflowExecutor

        Friend Sub New(executor As WorkflowExecutor)
            m_Executor = executor
        End Sub

        Public Function Exists(queueName As IComparable) As Boolean
            Return m_Queues.ContainsKey(queueName)
        End Function

        Public Function CreateWorkflowQueue(queueName As IComparable, transactional As Boolean) As WorkflowQueue
            If Exists(queueName) Then Throw New InvalidOperationException("Queue " & queueName.ToString() & " already exists.")
            Dim queue As New WorkflowQueue(queueName, m_Executor)
            m_Queues.Add(queueName, queue)
            Return queue
        End Function

        Public Function GetWorkflowQueue(queueName As IComparable) As WorkflowQueue
            If Not Exists(queueName) Then Throw New InvalidOperationException("Queue " & queueName.ToString() & " does not exist.")
            Return m_Queues(queueName)
        End Function

        Public Sub DeleteWorkflowQueue(queueName As IComparable)
            m_Queues.Remove(queueName)
        End Sub
    End Class

    <Serializable>
    Public Class TimerEventSubscription
        Private ReadOnly m_SubscriptionId As Guid
        Private ReadOnly m_InstanceId As Guid
        Private ReadOnly m_ExpiresAt As DateTime

        Public Sub New(timerId As Guid, workflowInstanceId As Guid, expiresAt As DateTime)
            m_SubscriptionId = timerId
            m_InstanceId = workflowInstanceId
            m_ExpiresAt = expiresAt
        End Sub

        Public ReadOnly Property SubscriptionId As Guid
            Get
                Return m_SubscriptionId
            End Get
        End Property

        Public ReadOnly Property WorkflowInstanceId As Guid
            Get
                Return m_InstanceId
            End Get
        End Property

        Public ReadOnly Property ExpiresAt As DateTime
            Get
                Return m_ExpiresAt
            End Get
        End Property

        Public ReadOnly Property QueueName As IComparable
            Get
                Return m_SubscriptionId
            End Get
        End Property
    End Class

    ''' <summary>The root activity's pending timers, earliest first.</summary>
    <Serializable>
    Public Class TimerEventSubscriptionCollection
        Public Shared ReadOnly TimerCollectionProperty As DependencyProperty = DependencyProperty.RegisterAttached("TimerCollection", GetType(TimerEventSubscriptionCollection), GetType(TimerEventSubscriptionCollection), Nothing)
        Private ReadOnly m_Items As New List(Of TimerEventSubscription)

        Public Sub Add(item As TimerEventSubscription)
            m_Items.Add(item)
        End Sub

        Public Sub Remove(timerSubscriptionId As Guid)
            m_Items.RemoveAll(Function(t) t.SubscriptionId = timerSubscriptionId)
        End Sub

        Public Function Peek() As TimerEventSubscription
            Return m_Items.OrderBy(Function(t) t.ExpiresAt).FirstOrDefault()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property
    End Class

End Namespace

Namespace System.Workflow.Runtime.Hosting

    ''' <summary>A service the host adds to the runtime; started and stopped with it.</summary>
    Public MustInherit Class WorkflowRuntimeService
        Private m_Runtime As WorkflowRuntime

        Protected ReadOnly Property Runtime As WorkflowRuntime
            Get
                Return m_Runtime
            End Get
        End Property

        Friend Sub SetRuntime(runtime As WorkflowRuntime)
            m_Runtime = runtime
        End Sub

        Protected Friend Overridable Sub Start()
            OnStarted()
        End Sub

        Protected Friend Overridable Sub [Stop]()
            OnStopped()
        End Sub

        Protected Overridable Sub OnStarted()
        End Sub

        Protected Overridable Sub OnStopped()
        End Sub

        Protected Sub RaiseServicesExceptionNotHandledEvent(exception As Exception, instanceId As Guid)
            If m_Runtime IsNot Nothing Then m_Runtime.RaiseServicesExceptionNotHandled(exception, instanceId)
        End Sub
    End Class

End Namespace
