' Stand-in for Windows Workflow Foundation 3 (System.Workflow.ComponentModel), which does not run on
' Mono: dependency properties, activities, composite activities and their execution contexts. The
' scheduler that really runs them is WorkflowExecutor at the end of this file.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Workflow.Runtime

Namespace System.Workflow.ComponentModel

    Public Enum ActivityExecutionStatus
        Initialized
        Executing
        Canceling
        Closed
        Compensating
        Faulting
    End Enum

    Public Enum ActivityExecutionResult
        None
        Succeeded
        Canceled
        Compensated
        Faulted
        Uninitialized
    End Enum

    <Flags>
    Public Enum DependencyPropertyOptions
        [Default] = 1
        [ReadOnly] = 2
        [Optional] = 4
        Metadata = 8
        NonSerialized = 16
        DelegateProperty = 32
    End Enum

    <Serializable>
    Public Class PropertyMetadata
        Private m_DefaultValue As Object
        Private m_Options As DependencyPropertyOptions = DependencyPropertyOptions.Default
        <NonSerialized> Private m_Attributes As Attribute()

        Public Sub New()
        End Sub

        Public Sub New(defaultValue As Object)
            m_DefaultValue = defaultValue
        End Sub

        Public Sub New(options As DependencyPropertyOptions, ParamArray attributes As Attribute())
            m_Options = options
            m_Attributes = attributes
        End Sub

        Public Sub New(defaultValue As Object, options As DependencyPropertyOptions, ParamArray attributes As Attribute())
            m_DefaultValue = defaultValue
            m_Options = options
            m_Attributes = attributes
        End Sub

        Public ReadOnly Property DefaultValue As Object
            Get
                Return m_DefaultValue
            End Get
        End Property

        Public ReadOnly Property Options As DependencyPropertyOptions
            Get
                Return m_Options
            End Get
        End Property

        Public Function GetAttributes() As Attribute()
            Return If(m_Attributes, New Attribute() {})
        End Function
    End Class

    ''' <summary>A registered property; two registrations are equal when owner type and name are.</summary>
    <Serializable>
    Public NotInheritable Class DependencyProperty
        Private Shared ReadOnly s_Registered As New List(Of DependencyProperty)
        Private ReadOnly m_Name As String
        Private ReadOnly m_PropertyType As Type
        Private ReadOnly m_OwnerType As Type
        Private ReadOnly m_Metadata As PropertyMetadata

        Private Sub New(name As String, propertyType As Type, ownerType As Type, metadata As PropertyMetadata)
            m_Name = name
            m_PropertyType = propertyType
            m_OwnerType = ownerType
            m_Metadata = If(metadata, New PropertyMetadata())
        End Sub

        Public Shared Function Register(name As String, propertyType As Type, ownerType As Type) As DependencyProperty
            Return Register(name, propertyType, ownerType, Nothing)
        End Function

        Public Shared Function Register(name As String, propertyType As Type, ownerType As Type, defaultMetadata As PropertyMetadata) As DependencyProperty
            Dim dp As New DependencyProperty(name, propertyType, ownerType, defaultMetadata)
            SyncLock s_Registered
                If s_Registered.Contains(dp) Then Throw New InvalidOperationException("DependencyProperty " & ownerType.FullName & "." & name & " is already registered.")
                s_Registered.Add(dp)
            End SyncLock
            Return dp
        End Function

        Public Shared Function RegisterAttached(name As String, propertyType As Type, ownerType As Type, defaultMetadata As PropertyMetadata) As DependencyProperty
            ' The property is registered like any other here and nothing marks it as attached,
            ' unlike the library, whose attached properties report IsAttached as true.
            Return Register(name, propertyType, ownerType, defaultMetadata)
        End Function

        ''' <summary>The properties registered by the type and its base types.</summary>
        Public Shared Function FromType(ownerType As Type) As IList(Of DependencyProperty)
            SyncLock s_Registered
                Return s_Registered.Where(Function(dp) dp.OwnerType.IsAssignableFrom(ownerType)).ToList()
            End SyncLock
        End Function

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property PropertyType As Type
            Get
                Return m_PropertyType
            End Get
        End Property

        Public ReadOnly Property OwnerType As Type
            Get
                Return m_OwnerType
            End Get
        End Property

        Public ReadOnly Property DefaultMetadata As PropertyMetadata
            Get
                Return m_Metadata
            End Get
        End Property

        Public ReadOnly Property IsEvent As Boolean
            Get
                Return GetType([Delegate]).IsAssignableFrom(m_PropertyType)
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As DependencyProperty = TryCast(obj, DependencyProperty)
            Return other IsNot Nothing AndAlso other.m_Name = m_Name AndAlso other.m_OwnerType.FullName = m_OwnerType.FullName
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (m_OwnerType.FullName & "." & m_Name).GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return m_Name
        End Function
    End Class

    ''' <summary>Holds dependency property values and the handlers added for event properties.</summary>
    <Serializable>
    Public MustInherit Class DependencyObject
        Private m_Values As New Dictionary(Of DependencyProperty, Object)
        <NonSerialized> Private m_Handlers As Dictionary(Of DependencyProperty, [Delegate])

        Public Function GetValue(dependencyProperty As DependencyProperty) As Object
            If dependencyProperty Is Nothing Then Throw New ArgumentNullException("dependencyProperty")
            Dim value As Object = Nothing
            If m_Values.TryGetValue(dependencyProperty, value) Then Return value
            If dependencyProperty.DefaultMetadata.DefaultValue IsNot Nothing Then Return dependencyProperty.DefaultMetadata.DefaultValue
            If dependencyProperty.PropertyType.IsValueType Then Return Activator.CreateInstance(dependencyProperty.PropertyType)
            Return Nothing
        End Function

        Public Sub SetValue(dependencyProperty As DependencyProperty, value As Object)
            If dependencyProperty Is Nothing Then Throw New ArgumentNullException("dependencyProperty")
            m_Values(dependencyProperty) = value
        End Sub

        Public Function IsBindingSet(dependencyProperty As DependencyProperty) As Boolean
            ' Always false here, since no binding can be stored; in the library it is true when an
            ' ActivityBind is set for the property.
            Return False
        End Function

        Public Sub [AddHandler](dependencyEvent As DependencyProperty, value As Object)
            If m_Handlers Is Nothing Then m_Handlers = New Dictionary(Of DependencyProperty, [Delegate])
            Dim existing As [Delegate] = Nothing
            m_Handlers.TryGetValue(dependencyEvent, existing)
            m_Handlers(dependencyEvent) = [Delegate].Combine(existing, CType(value, [Delegate]))
        End Sub

        Public Sub [RemoveHandler](dependencyEvent As DependencyProperty, value As Object)
            Dim existing As [Delegate] = Nothing
            If m_Handlers IsNot Nothing AndAlso m_Handlers.TryGetValue(dependencyEvent, existing) Then
                m_Handlers(dependencyEvent) = [Delegate].Remove(existing, CType(value, [Delegate]))
            End If
        End Sub

        Protected Function GetInvocationList(Of T)(dependencyEvent As DependencyProperty) As T()
            Dim existing As [Delegate] = Nothing
            If m_Handlers Is Nothing OrElse Not m_Handlers.TryGetValue(dependencyEvent, existing) OrElse existing Is Nothing Then Return New T() {}
            Return existing.GetInvocationList().Cast(Of T)().ToArray()
        End Function

        ''' <summary>Gives a MemberwiseClone copy its own values and handlers.</summary>
        Friend Sub CopyValuesTo(target As DependencyObject)
            target.m_Values = New Dictionary(Of DependencyProperty, Object)(m_Values)
            If m_Handlers IsNot Nothing Then target.m_Handlers = New Dictionary(Of DependencyProperty, [Delegate])(m_Handlers)
        End Sub
    End Class

    Public Interface IActivityEventListener(Of T As EventArgs)
        Sub OnEvent(sender As Object, e As T)
    End Interface

    <Serializable>
    Public Class ActivityExecutionStatusChangedEventArgs
        Inherits EventArgs
        Private ReadOnly m_Status As ActivityExecutionStatus
        Private ReadOnly m_Result As ActivityExecutionResult
        Private ReadOnly m_Activity As Activity

        Friend Sub New(status As ActivityExecutionStatus, result As ActivityExecutionResult, activity As Activity)
            m_Status = status
            m_Result = result
            m_Activity = activity
        End Sub

        Public ReadOnly Property ExecutionStatus As ActivityExecutionStatus
            Get
                Return m_Status
            End Get
        End Property

        Public ReadOnly Property ExecutionResult As ActivityExecutionResult
            Get
                Return m_Result
            End Get
        End Property

        Public ReadOnly Property Activity As Activity
            Get
                Return m_Activity
            End Get
        End Property
    End Class

    <Serializable>
    Public Class QueueEventArgs
        Inherits EventArgs
        Private ReadOnly m_QueueName As IComparable

        Friend Sub New(queueName As IComparable)
            m_QueueName = queueName
        End Sub

        Public ReadOnly Property QueueName As IComparable
            Get
                Return m_QueueName
            End Get
        End Property
    End Class

    <Serializable>
    Public MustInherit Class ActivityCondition
        Inherits DependencyObject
        Public MustOverride Function Evaluate(activity As Activity, provider As IServiceProvider) As Boolean
    End Class

    ''' <summary>The unit of work: Execute, Cancel and the status that the executor moves on.</summary>
    <Serializable>
    Public Class Activity
        Inherits DependencyObject

        Public Shared ReadOnly NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(Activity))
        Public Shared ReadOnly EnabledProperty As DependencyProperty = DependencyProperty.Register("Enabled", GetType(Boolean), GetType(Activity), New PropertyMetadata(True))
        Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(Activity))
        Public Shared ReadOnly ExecutingEvent As DependencyProperty = DependencyProperty.Register("Executing", GetType(EventHandler(Of ActivityExecutionStatusChangedEventArgs)), GetType(Activity))
        Public Shared ReadOnly ClosedEvent As DependencyProperty = DependencyProperty.Register("Closed", GetType(EventHandler(Of ActivityExecutionStatusChangedEventArgs)), GetType(Activity))
        Public Shared ReadOnly StatusChangedEvent As DependencyProperty = DependencyProperty.Register("StatusChanged", GetType(EventHandler(Of ActivityExecutionStatusChangedEventArgs)), GetType(Activity))
        Friend Shared ReadOnly InstanceIdProperty As DependencyProperty = DependencyProperty.Register("WorkflowInstanceId", GetType(Guid), GetType(Activity))

        <NonSerialized> Friend m_Parent As CompositeActivity
        <NonSerialized> Private m_Listeners As List(Of KeyValuePair(Of DependencyProperty, IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)))
        Private m_Status As ActivityExecutionStatus = ActivityExecutionStatus.Initialized
        Private m_Result As ActivityExecutionResult = ActivityExecutionResult.None

        Public Sub New()
            Name = Me.GetType().Name
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Property Name As String
            Get
                Return CStr(GetValue(NameProperty))
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public ReadOnly Property QualifiedName As String
            Get
                ' Only the activity's own name here; the library prefixes the name with the
                ' qualified name of an enclosing custom activity.
                Return Name
            End Get
        End Property

        Public Property Enabled As Boolean
            Get
                Return CBool(GetValue(EnabledProperty))
            End Get
            Set(value As Boolean)
                SetValue(EnabledProperty, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return CStr(GetValue(DescriptionProperty))
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property

        Public ReadOnly Property Parent As CompositeActivity
            Get
                Return m_Parent
            End Get
        End Property

        Public ReadOnly Property ExecutionStatus As ActivityExecutionStatus
            Get
                Return m_Status
            End Get
        End Property

        Public ReadOnly Property ExecutionResult As ActivityExecutionResult
            Get
                Return m_Result
            End Get
        End Property

        Public ReadOnly Property WorkflowInstanceId As Guid
            Get
                Return CType(Root.GetValue(InstanceIdProperty), Guid)
            End Get
        End Property

        Friend ReadOnly Property Root As Activity
            Get
                Dim a As Activity = Me
                While a.m_Parent IsNot Nothing
                    a = a.m_Parent
                End While
                Return a
            End Get
        End Property

        Protected Friend Overridable Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Return ActivityExecutionStatus.Closed
        End Function

        Protected Friend Overridable Function Cancel(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
            Return ActivityExecutionStatus.Closed
        End Function

        Protected Friend Overridable Function HandleFault(executionContext As ActivityExecutionContext, exception As Exception) As ActivityExecutionStatus
            Return ActivityExecutionStatus.Closed
        End Function

        Protected Friend Overridable Sub Initialize(provider As IServiceProvider)
        End Sub

        Protected Friend Overridable Sub Uninitialize(provider As IServiceProvider)
        End Sub

        Protected Friend Overridable Sub OnClosed(provider As IServiceProvider)
        End Sub

        Protected Friend Overridable Sub OnActivityExecutionContextLoad(provider As IServiceProvider)
        End Sub

        Protected Friend Overridable Sub OnActivityExecutionContextUnload(provider As IServiceProvider)
        End Sub

        Public Sub RegisterForStatusChange(dependencyProp As DependencyProperty, activityStatusChangeListener As IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs))
            Listeners.Add(New KeyValuePair(Of DependencyProperty, IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs))(dependencyProp, activityStatusChangeListener))
        End Sub

        Public Sub UnregisterForStatusChange(dependencyProp As DependencyProperty, activityStatusChangeListener As IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs))
            Listeners.RemoveAll(Function(kv) kv.Key.Equals(dependencyProp) AndAlso kv.Value Is activityStatusChangeListener)
        End Sub

        Private ReadOnly Property Listeners As List(Of KeyValuePair(Of DependencyProperty, IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)))
            Get
                If m_Listeners Is Nothing Then m_Listeners = New List(Of KeyValuePair(Of DependencyProperty, IActivityEventListener(Of ActivityExecutionStatusChangedEventArgs)))
                Return m_Listeners
            End Get
        End Property

        Protected Sub RaiseGenericEvent(Of T As EventArgs)(dependencyEvent As DependencyProperty, sender As Object, e As T)
            For Each handler As [Delegate] In GetInvocationList(Of [Delegate])(dependencyEvent)
                handler.DynamicInvoke(sender, e)
            Next
        End Sub

        Protected Sub [RaiseEvent](dependencyEvent As DependencyProperty, sender As Object, e As EventArgs)
            RaiseGenericEvent(Of EventArgs)(dependencyEvent, sender, e)
        End Sub

        ''' <summary>Moves the status on and tells the listeners registered for it.</summary>
        Friend Sub SetStatus(status As ActivityExecutionStatus, result As ActivityExecutionResult, executor As WorkflowExecutor)
            m_Status = status
            m_Result = result
            Dim e As New ActivityExecutionStatusChangedEventArgs(status, result, Me)
            ' Only Executing and Closed have events here, and handlers added with AddHandler for
            ' StatusChangedEvent are never raised; the library also has Canceling, Faulting and
            ' Compensating events and raises StatusChanged handlers on every change.
            Dim statusEvent As DependencyProperty = If(status = ActivityExecutionStatus.Closed, ClosedEvent, If(status = ActivityExecutionStatus.Executing, ExecutingEvent, Nothing))
            For Each kv In Listeners.ToList()
                If kv.Key.Equals(StatusChangedEvent) OrElse kv.Key.Equals(statusEvent) Then
                    Dim listener = kv.Value
                    Dim listenerActivity As Activity = If(TryCast(listener, Activity), Me)
                    executor.Schedule(Sub() listener.OnEvent(New ActivityExecutionContext(listenerActivity, executor), e))
                End If
            Next
            If statusEvent IsNot Nothing Then RaiseGenericEvent(statusEvent, Me, e)
        End Sub

        ''' <summary>A fresh copy for a new execution context: same property values, status reset.</summary>
        Friend Overridable Function CloneActivity() As Activity
            Dim copy As Activity = DirectCast(MemberwiseClone(), Activity)
            copy.ResetForClone()
            CopyValuesTo(copy)
            Return copy
        End Function

        Private Sub ResetForClone()
            m_Listeners = Nothing
            m_Status = ActivityExecutionStatus.Initialized
            m_Result = ActivityExecutionResult.None
        End Sub

        Public Sub Save(stream As Stream)
            Call New BinaryFormatter().Serialize(stream, Me)
        End Sub

        Public Shared Function Load(stream As Stream, outerActivity As Activity) As Activity
            Dim loaded As Activity = DirectCast(New BinaryFormatter().Deserialize(stream), Activity)
            loaded.m_Parent = TryCast(outerActivity, CompositeActivity)
            Return loaded
        End Function

        Public Overrides Function ToString() As String
            Return QualifiedName & " [" & Me.GetType().FullName & "]"
        End Function
    End Class

    <Serializable>
    Public NotInheritable Class ActivityCollection
        Inherits Collection(Of Activity)
        Private ReadOnly m_Owner As CompositeActivity

        Friend Sub New(owner As CompositeActivity)
            m_Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Activity)
            item.m_Parent = m_Owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).m_Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub
    End Class

    <Serializable>
    Public Class CompositeActivity
        Inherits Activity
        Private m_Activities As ActivityCollection
        <NonSerialized> Private m_Dynamic As Dictionary(Of Activity, List(Of Activity))

        Public Sub New()
            MyBase.New()
            m_Activities = New ActivityCollection(Me)
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
            m_Activities = New ActivityCollection(Me)
        End Sub

        Public ReadOnly Property Activities As ActivityCollection
            Get
                Return m_Activities
            End Get
        End Property

        Public ReadOnly Property EnabledActivities As ReadOnlyCollection(Of Activity)
            Get
                Return New ReadOnlyCollection(Of Activity)(m_Activities.Where(Function(a) a.Enabled).ToList())
            End Get
        End Property

        ''' <summary>The running copies of a child, one per open execution context.</summary>
        Protected Function GetDynamicActivities(activity As Activity) As Activity()
            Dim list As List(Of Activity) = Nothing
            If m_Dynamic IsNot Nothing AndAlso m_Dynamic.TryGetValue(activity, list) Then Return list.ToArray()
            Return New Activity() {}
        End Function

        Friend Sub AddDynamic(template As Activity, copy As Activity)
            If m_Dynamic Is Nothing Then m_Dynamic = New Dictionary(Of Activity, List(Of Activity))
            If Not m_Dynamic.ContainsKey(template) Then m_Dynamic(template) = New List(Of Activity)
            m_Dynamic(template).Add(copy)
        End Sub

        Friend Sub RemoveDynamic(template As Activity, copy As Activity)
            If m_Dynamic IsNot Nothing AndAlso m_Dynamic.ContainsKey(template) Then m_Dynamic(template).Remove(copy)
        End Sub

        Protected Friend Overrides Sub Initialize(provider As IServiceProvider)
            For Each child As Activity In m_Activities
                child.Initialize(provider)
            Next
        End Sub

        Friend Overrides Function CloneActivity() As Activity
            Dim copy As CompositeActivity = DirectCast(MyBase.CloneActivity(), CompositeActivity)
            copy.m_Dynamic = Nothing
            copy.m_Activities = New ActivityCollection(copy)
            For Each child As Activity In m_Activities
                copy.m_Activities.Add(child.CloneActivity())
            Next
            Return copy
        End Function
    End Class

    ''' <summary>What an activity sees while it runs: services, and the calls that schedule others.</summary>
    Public NotInheritable Class ActivityExecutionContext
        Implements IServiceProvider, IDisposable

        Private ReadOnly m_Activity As Activity
        Friend ReadOnly Executor As WorkflowExecutor
        Friend ReadOnly Template As Activity

        Friend Sub New(activity As Activity, executor As WorkflowExecutor, Optional template As Activity = Nothing)
            m_Activity = activity
            Me.Executor = executor
            Me.Template = template
        End Sub

        Public ReadOnly Property Activity As Activity
            Get
                Return m_Activity
            End Get
        End Property

        Public ReadOnly Property ExecutionContextManager As ActivityExecutionContextManager
            Get
                Return New ActivityExecutionContextManager(Me)
            End Get
        End Property

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Executor.GetService(serviceType)
        End Function

        Public Function GetService(Of T)() As T
            Return CType(GetService(GetType(T)), T)
        End Function

        Public Sub ExecuteActivity(activity As Activity)
            ' Only the Initialized status is checked here; the library also requires the activity
            ' to be a child of this context's activity.
            Executor.ScheduleExecute(activity)
        End Sub

        Public Sub CancelActivity(activity As Activity)
            ' An activity that is not executing is skipped silently here, whereas the library
            ' throws InvalidOperationException for it.
            Executor.ScheduleCancel(activity)
        End Sub

        Public Sub CloseActivity()
            ' No checks are made here; the library throws when child activities of the closing
            ' activity are still running.
            Executor.Close(m_Activity)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class ActivityExecutionContextManager
        Private ReadOnly m_Owner As ActivityExecutionContext

        Friend Sub New(owner As ActivityExecutionContext)
            m_Owner = owner
        End Sub

        ''' <summary>Runs a child in a context of its own: a fresh copy of the child, initialized.</summary>
        Public Function CreateExecutionContext(activity As Activity) As ActivityExecutionContext
            Dim copy As Activity = activity.CloneActivity()
            copy.m_Parent = activity.Parent
            activity.Parent.AddDynamic(activity, copy)
            copy.Initialize(m_Owner.Executor)
            Dim context As New ActivityExecutionContext(copy, m_Owner.Executor, activity)
            m_Owner.Executor.Contexts.Add(context)
            Return context
        End Function

        Public Function GetExecutionContext(activity As Activity) As ActivityExecutionContext
            Return m_Owner.Executor.Contexts.FirstOrDefault(Function(c) c.Activity Is activity OrElse c.Template Is activity)
        End Function

        Public Sub CompleteExecutionContext(childContext As ActivityExecutionContext)
            CompleteExecutionContext(childContext, False)
        End Sub

        Public Sub CompleteExecutionContext(childContext As ActivityExecutionContext, forcePersist As Boolean)
            ' forcePersist has no effect here, unlike the library, which persists the completed
            ' context when it is true.
            If childContext Is Nothing Then Throw New ArgumentNullException("childContext")
            m_Owner.Executor.Contexts.Remove(childContext)
            childContext.Activity.Parent.RemoveDynamic(childContext.Template, childContext.Activity)
            childContext.Activity.OnActivityExecutionContextUnload(m_Owner.Executor)
        End Sub

        Public ReadOnly Property ExecutionContexts As ReadOnlyCollection(Of ActivityExecutionContext)
            Get
                Return New ReadOnlyCollection(Of ActivityExecutionContext)(m_Owner.Executor.Contexts.Where(Function(c) c.Activity.Parent Is m_Owner.Activity).ToList())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs one workflow instance: a queue of work items (execute, cancel, notify), and, when the
    ''' queue is empty, the earliest timer of the root's timer collection, waited for and delivered.
    ''' </summary>
    Friend NotInheritable Class WorkflowExecutor
        Implements IServiceProvider

        Private ReadOnly m_Work As New Queue(Of Action)
        Friend ReadOnly Contexts As New List(Of ActivityExecutionContext)
        Friend ReadOnly Runtime As WorkflowRuntime
        Friend ReadOnly Root As Activity
        Friend ReadOnly Queuing As WorkflowQueuingService

        Friend Sub New(runtime As WorkflowRuntime, root As Activity, instanceId As Guid)
            Me.Runtime = runtime
            Me.Root = root
            Queuing = New WorkflowQueuingService(Me)
            root.SetValue(Activity.InstanceIdProperty, instanceId)
            root.SetValue(TimerEventSubscriptionCollection.TimerCollectionProperty, New TimerEventSubscriptionCollection())
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            If serviceType.IsAssignableFrom(GetType(WorkflowQueuingService)) AndAlso serviceType IsNot GetType(Object) Then Return Queuing
            Return Runtime.GetService(serviceType)
        End Function

        Friend Sub Schedule(work As Action)
            m_Work.Enqueue(work)
        End Sub

        Friend Sub ScheduleExecute(activity As Activity)
            If activity.ExecutionStatus <> ActivityExecutionStatus.Initialized Then Throw New InvalidOperationException("Activity " & activity.QualifiedName & " has already run.")
            activity.SetStatus(ActivityExecutionStatus.Executing, ActivityExecutionResult.None, Me)
            Schedule(Sub()
                         If activity.ExecutionStatus <> ActivityExecutionStatus.Executing Then Return
                         Dim context As New ActivityExecutionContext(activity, Me)
                         Dim status = activity.Execute(context)
                         If status = ActivityExecutionStatus.Canceling Then
                             ' Execute gave up: the activity ends as cancelled and the run goes on.
                             activity.SetStatus(status, ActivityExecutionResult.None, Me)
                             status = ActivityExecutionStatus.Closed
                         ElseIf status = ActivityExecutionStatus.Faulting Then
                             ' Execute reported a fault: it is handled, and the workflow ends.
                             activity.SetStatus(status, ActivityExecutionResult.None, Me)
                             activity.HandleFault(context, Nothing)
                             Close(activity)
                             ' Here a fault ends the whole run with an exception; in the library
                             ' the fault passes on to the parent's fault handling and the workflow
                             ' may go on.
                             Throw New InvalidOperationException("Activity " & activity.QualifiedName & " faulted; the workflow is terminated.")
                         End If
                         If status = ActivityExecutionStatus.Closed Then Close(activity)
                     End Sub)
        End Sub

        Friend Sub ScheduleCancel(activity As Activity)
            If activity.ExecutionStatus <> ActivityExecutionStatus.Executing Then Return
            activity.SetStatus(ActivityExecutionStatus.Canceling, ActivityExecutionResult.None, Me)
            Schedule(Sub()
                         Dim status = activity.Cancel(New ActivityExecutionContext(activity, Me))
                         If status = ActivityExecutionStatus.Closed Then Close(activity)
                     End Sub)
        End Sub

        Friend Sub Close(activity As Activity)
            If activity.ExecutionStatus = ActivityExecutionStatus.Closed Then Return
            Dim result = If(activity.ExecutionStatus = ActivityExecutionStatus.Canceling, ActivityExecutionResult.Canceled,
                            If(activity.ExecutionStatus = ActivityExecutionStatus.Faulting, ActivityExecutionResult.Faulted, ActivityExecutionResult.Succeeded))
            activity.SetStatus(ActivityExecutionStatus.Closed, result, Me)
            activity.OnClosed(Me)
        End Sub

        ''' <summary>Runs the root to its end; an exception thrown by an activity ends the run.</summary>
        Friend Sub Run()
            Root.Initialize(Me)
            ScheduleExecute(Root)
            Try
                Do
                    While m_Work.Count > 0
                        m_Work.Dequeue().Invoke()
                    End While
                    If Root.ExecutionStatus = ActivityExecutionStatus.Closed Then Exit Do
                    Dim timers = CType(Root.GetValue(TimerEventSubscriptionCollection.TimerCollectionProperty), TimerEventSubscriptionCollection)
                    Dim nextTimer = timers.Peek()
                    ' An idle workflow with no pending timer ends the run with an exception here;
                    ' in the library an idle instance waits until the host delivers data to one of
                    ' its queues.
                    If nextTimer Is Nothing Then Throw New InvalidOperationException("Workflow is idle with nothing left to wait for.")
                    Dim wait = nextTimer.ExpiresAt - DateTime.UtcNow
                    If wait > TimeSpan.Zero Then Threading.Thread.Sleep(wait)
                    timers.Remove(nextTimer.SubscriptionId)
                    If Queuing.Exists(nextTimer.QueueName) Then Queuing.GetWorkflowQueue(nextTimer.QueueName).Enqueue(nextTimer.SubscriptionId)
                Loop
            Finally
                Root.OnActivityExecutionContextUnload(Me)
            End Try
        End Sub
    End Class

End Namespace
