' Implements a workflow delay whose length is set in this order: DefaultTimeoutDuration, then a
' duration looked up by DelayName through DelayConfigurationService, then
' InitializeTimeoutDuration handlers, and finally an EndDate string. On the first subscription,
' OnInitializeTimeoutDuration fixes the absolute end of the delay in _expiredUtc. Subscribe then
' creates a workflow queue named by SubscriptionID and adds a timer for the same Guid to the root
' activity's timer collection. GetNextIntervalExpired sets that timer at most 47 days ahead. Each
' timer event reaches OnEvent, which removes the queue and timer through Unsubscribe and then
' either closes the activity or subscribes again for the next interval.
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.Activities
Imports System.Drawing
Imports System.ComponentModel
Imports System.Diagnostics

<Description("Delays execution for specified amount of time. Also supports delays > 49 days when used with the ManualWorkflowSchedulerService from an IIS workerprocess."), ToolboxBitmap(GetType(ConfigurableDelayActivity), "ConfigurableDelayActivity.png"), DefaultEvent("InitializeTimeoutDuration") > _
Public Class ConfigurableDelayActivity
    Inherits Activity
    Implements IEventActivity, IActivityEventListener(Of QueueEventArgs)

    ''' <summary>
    ''' Longest span one timer is scheduled ahead. Longer delays are split into consecutive
    ''' intervals of at most this length, which keeps each timer below the 49-day limit named in the
    ''' class description.
    ''' </summary>
    Private Shared MAX_INTERVAL_DURATION As TimeSpan = TimeSpan.FromDays(47)

    ''' <summary>
    ''' Absolute UTC end of the whole delay, not of the current interval. It is fixed once in
    ''' OnInitializeTimeoutDuration and compared with DateTime.UtcNow in Execute, OnEvent and
    ''' GetNextIntervalExpired.
    ''' </summary>
    Private _expiredUtc As DateTime
    ''' <summary>
    ''' Becomes True once the end time is fixed, so later Subscribe calls for the following
    ''' intervals reuse _expiredUtc instead of recomputing the duration from the current time.
    ''' </summary>
    Private _initialized As Boolean = False
    ''' <summary>
    ''' Handler of an enclosing listen activity. It is only told about the timer that ends the
    ''' whole delay; earlier intervals are handled here. It is kept as a dependency property,
    ''' so that the fields of a persisted delay stay the same.
    ''' </summary>
    Private Shared ReadOnly ParentEventHandlerProperty As DependencyProperty = DependencyProperty.Register("ParentEventHandler", GetType(IActivityEventListener(Of QueueEventArgs)), GetType(ConfigurableDelayActivity))

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    ' add a new event where you can set the duration of the timout which is exposed in the designer
    <Description("Please specify handler to initialize timeout duration. This event is raised after the duration has been set according to the configured DelayName."), Browsable(True), Category("Handlers")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Custom Event InitializeTimeoutDuration As EventHandler(Of EventArgs)
        AddHandler(ByVal value As EventHandler(Of EventArgs))
            ' Handlers are stored in the InitializeTimeoutDurationEvent dependency property. The
            ' RaiseEvent block is empty; the event is raised through RaiseGenericEvent in
            ' OnInitializeTimeoutDuration.
            MyBase.AddHandler(InitializeTimeoutDurationEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As EventHandler(Of EventArgs))
            MyBase.RemoveHandler(InitializeTimeoutDurationEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event
    Public Shared ReadOnly InitializeTimeoutDurationEvent As DependencyProperty = DependencyProperty.Register("InitializeTimeoutDuration", GetType(EventHandler(Of EventArgs)), GetType(ConfigurableDelayActivity))

    ''' <summary>
    ''' Starting value of TimeoutDuration on every initialization, and the value passed along with
    ''' DelayName to the configuration service. It defaults to zero, so an unconfigured delay ends
    ''' at its first timer.
    ''' </summary>
    <Description("Specify the default duration of delay. This delay will be used when no delay configuration could be found for the specified delay name.")> _
    Public Property DefaultTimeoutDuration() As TimeSpan
        Get
            Dim _obj As Object = GetValue(DefaultTimeoutDurationProperty)
            If _obj Is Nothing Then Return Nothing
            Return CType(_obj, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(DefaultTimeoutDurationProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DefaultTimeoutDurationProperty As DependencyProperty = DependencyProperty.Register("DefaultTimeoutDuration", GetType(TimeSpan), GetType(ConfigurableDelayActivity), New PropertyMetadata(New TimeSpan(0, 0, 0)))

    ''' <summary>
    ''' Overwritten in OnInitializeTimeoutDuration when the delay first subscribes. A value set
    ''' earlier survives only if an InitializeTimeoutDuration handler sets it again, and those
    ''' handlers still run before the EndDate override.
    ''' </summary>
    <Browsable(False)> _
    <Description("The actual duration of delay.")> _
    Public Property TimeoutDuration() As TimeSpan
        Get
            Dim _obj As Object = GetValue(TimeoutDurationProperty)
            If _obj Is Nothing Then Return Nothing
            Return CType(_obj, TimeSpan)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(TimeoutDurationProperty, value)
        End Set
    End Property
    Public Shared ReadOnly TimeoutDurationProperty As DependencyProperty = DependencyProperty.Register("TimeoutDuration", GetType(TimeSpan), GetType(ConfigurableDelayActivity), New PropertyMetadata(New TimeSpan(0, 0, 0)))

    ''' <summary>
    ''' The same Guid serves as the queue name (through QueueName) and as the timer subscription id,
    ''' so the timer added in AddTimerSubscription and the queue created in Subscribe belong
    ''' together.
    ''' </summary>
    <Browsable(False)> _
    <Description("The subscription ID of the timer-event registration.")> _
    Public Property SubscriptionID() As Guid
        Get
            Dim _obj As Object = GetValue(ConfigurableDelayActivity.SubscriptionIDProperty)
            If _obj Is Nothing Then Return Nothing
            Return CType(_obj, Guid)
        End Get
        Set(ByVal value As Guid)
            SetValue(ConfigurableDelayActivity.SubscriptionIDProperty, value)
        End Set
    End Property
    Private Shared ReadOnly SubscriptionIDProperty As DependencyProperty = DependencyProperty.Register("SubscriptionID", GetType(Guid), GetType(ConfigurableDelayActivity))

    ''' <summary>
    ''' An empty or Nothing name skips the configuration lookup and leaves DefaultTimeoutDuration in
    ''' force.
    ''' </summary>
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Category("Delay")> _
    <Description("Name of the configuration to use for this delay.")> _
    Public Property DelayName() As String


    <Description("Expiry Date of Delay (Calculates the duration).")> _
    Public Property EndDate() As String
        Get
            Return CType(GetValue(ConfigurableDelayActivity.EndDateProperty), String)
        End Get
        Set(ByVal value As String)
            ' In Visual Basic, Nothing compares equal to String.Empty, so assigning Nothing takes
            ' the Else branch and sets a zero duration.
            If Not value = String.Empty Then
                Dim EndHelper As DateTime
                Try
                    ' Expects yyyyMMddHHmmss in local time. The string is cut at offsets 0, 4, 6,
                    ' 8, 10 and 12, and each piece is converted implicitly to an integer argument.
                    ' A string that is too short, contains non-digits or names an impossible month
                    ' or day throws here and is turned into the ArgumentException below.
                    EndHelper = New DateTime(value.Substring(0, 4), value.Substring(4, 2), value.Substring(6, 2), value.Substring(8, 2), value.Substring(10, 2), value.Substring(12, 2))
                Catch ex As Exception
                    Throw New ArgumentException("Date is not valid. Use yyyyMMddHHmmss.")
                End Try
                ' This duration is provisional. OnInitializeTimeoutDuration recalculates it from
                ' EndDate at the moment the delay actually starts.
                TimeoutDuration = EndHelper - Now
            Else
                TimeoutDuration = TimeSpan.FromSeconds(0)
            End If
            ' Stored only after parsing succeeded, so an invalid value leaves the previous EndDate
            ' in place.
            MyBase.SetValue(ConfigurableDelayActivity.EndDateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly EndDateProperty As DependencyProperty = DependencyProperty.Register("EndDate", GetType(String), GetType(ConfigurableDelayActivity))

    ''' <summary>
    ''' Parses with no error handling of its own. It is called only when EndDate is non-empty and
    ''' relies on the setter having validated the string.
    ''' </summary>
    Private ReadOnly Property EndDateAsDate() As DateTime
        Get
            Dim _date As String = Me.EndDate
            Return New DateTime(_date.Substring(0, 4), _date.Substring(4, 2), _date.Substring(6, 2), _date.Substring(8, 2), _date.Substring(10, 2), _date.Substring(12, 2))
        End Get
    End Property

    Protected Overrides Sub Initialize(ByVal provider As System.IServiceProvider)
        ' A Guid is assigned only when none is set, so an existing id is kept and the queue name
        ' stays stable.
        If Me.SubscriptionID = Guid.Empty Then
            Me.SubscriptionID = Guid.NewGuid()
        End If

        MyBase.Initialize(provider)
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' On a first run _initialized is False, so the activity always subscribes and waits. It
        ' closes here directly only when the end time was already fixed and has passed.
        If _initialized AndAlso _expiredUtc < DateTime.UtcNow Then
            ' Expired
            Me.Unsubscribe(executionContext, Me)

            Return ActivityExecutionStatus.Closed
        Else
            ' Registers itself as the handler, so timer events come back to OnEvent. Returning
            ' Executing keeps the activity open until OnEvent calls CloseActivity.
            Me.Subscribe(executionContext, Me)

            Return ActivityExecutionStatus.Executing
        End If
    End Function

    Protected Overrides Function Cancel(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' Removes the queue and timer, discarding any pending queue items, so a later timer event
        ' finds nothing registered.
        Me.Unsubscribe(executionContext, Me)

        Return ActivityExecutionStatus.Closed
    End Function

#Region "IEventActivity Members"

    Public ReadOnly Property QueueName() As System.IComparable Implements System.Workflow.Activities.IEventActivity.QueueName
        Get
            Return Me.SubscriptionID
        End Get
    End Property

    Public Sub Subscribe(ByVal parentContext As System.Workflow.ComponentModel.ActivityExecutionContext, ByVal parentEventHandler As System.Workflow.ComponentModel.IActivityEventListener(Of System.Workflow.ComponentModel.QueueEventArgs)) Implements System.Workflow.Activities.IEventActivity.Subscribe
        ' The duration is resolved once, on the first subscription, whether Subscribe is reached
        ' through Execute or called directly by an enclosing listen.
        If Not _initialized Then
            Me.OnInitializeTimeoutDuration(parentContext)
        End If

        Dim service As System.Workflow.Runtime.WorkflowQueuingService = parentContext.GetService(Of System.Workflow.Runtime.WorkflowQueuingService)()

        ' An existing queue is torn down first, and its timer with it, so subscribing again does
        ' not add a second timer for the same Guid.
        If service.Exists(Me.QueueName) Then
            Me.Unsubscribe(parentContext, parentEventHandler)
        End If

        ' False makes the queue non-transactional.
        Dim queue As System.Workflow.Runtime.WorkflowQueue = service.CreateWorkflowQueue(Me.QueueName, False)
        Dim _expires As DateTime = GetNextIntervalExpired()
        Dim _listener As IActivityEventListener(Of QueueEventArgs) = parentEventHandler
        ' Example: with 100 days remaining, _expires is now plus 47 days, which is earlier than
        ' _expiredUtc. An outside handler is therefore saved in ParentEventHandlerProperty and
        ' this activity listens in its place. With 30 days remaining, _expires equals _expiredUtc
        ' and the outside handler is registered directly.
        If _expires < _expiredUtc AndAlso parentEventHandler IsNot Me Then
            Me.SetValue(ParentEventHandlerProperty, parentEventHandler)
            _listener = Me
        End If
        queue.RegisterForQueueItemAvailable(_listener, Me.QualifiedName)

        ' The timer is set for the end of the current interval, not for the end of the whole
        ' delay.
        AddTimerSubscription(Me.SubscriptionID, Me.WorkflowInstanceId, _expires)
    End Sub

    Public Sub Unsubscribe(ByVal parentContext As System.Workflow.ComponentModel.ActivityExecutionContext, ByVal parentEventHandler As System.Workflow.ComponentModel.IActivityEventListener(Of System.Workflow.ComponentModel.QueueEventArgs)) Implements System.Workflow.Activities.IEventActivity.Unsubscribe
        Dim _service As System.Workflow.Runtime.WorkflowQueuingService = parentContext.GetService(Of System.Workflow.Runtime.WorkflowQueuingService)()
        Dim _workflowQueue As System.Workflow.Runtime.WorkflowQueue = Nothing

        ' An InvalidOperationException while looking up the queue is treated as no queue, so
        ' nothing is drained or removed.
        Try
            If _service.Exists(Me.QueueName) Then _workflowQueue = _service.GetWorkflowQueue(Me.QueueName)
        Catch ex As InvalidOperationException
            ' do nothing
        End Try

        If _workflowQueue IsNot Nothing Then
            ' Leftover items are dequeued and discarded before the queue is deleted.
            While _workflowQueue.Count > 0
                _workflowQueue.Dequeue()
            End While

            RemoveTimerSubscription(Me.SubscriptionID)
            _workflowQueue.UnregisterForQueueItemAvailable(parentEventHandler)
            _service.DeleteWorkflowQueue(Me.QueueName)
        End If
    End Sub

#End Region

#Region "IActivityEventListener(Of QueueEventArgs) Members"

    Public Sub OnEvent(ByVal sender As Object, ByVal e As System.Workflow.ComponentModel.QueueEventArgs) Implements System.Workflow.ComponentModel.IActivityEventListener(Of System.Workflow.ComponentModel.QueueEventArgs).OnEvent
        ' Events that arrive when the activity is not Executing, for example after Cancel, are
        ' ignored, except the interval timers of an enclosing listen: they start the next
        ' interval, and only the timer of the last one reaches the listen's handler.
        If Me.ExecutionStatus = ActivityExecutionStatus.Executing Then
            ' The sender is the execution context the queue item arrived on. It is used both for
            ' tearing down and for subscribing again.
            Dim _context As ActivityExecutionContext = TryCast(sender, ActivityExecutionContext)
            Me.Unsubscribe(_context, Me)

            ' Trace for a 100-day delay: the first event comes after 47 days with 53 days left, so
            ' Subscribe schedules another 47 days. The second event leaves 6 days, which becomes
            ' the final interval. The third event finds the end reached and closes the activity.
            If _expiredUtc <= DateTime.UtcNow Then
                _context.CloseActivity()
            Else
                Me.Subscribe(_context, Me)
            End If
        ElseIf Me.GetValue(ParentEventHandlerProperty) IsNot Nothing Then
            Dim _context As ActivityExecutionContext = TryCast(sender, ActivityExecutionContext)
            Me.Unsubscribe(_context, Me)
            ' Passes the saved outer handler back in, so Subscribe decides again whether to keep
            ' intercepting or, for the final interval, register that handler on the queue.
            Me.Subscribe(_context, CType(Me.GetValue(ParentEventHandlerProperty), IActivityEventListener(Of QueueEventArgs)))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The order in this method lets event handlers override the configured value and lets EndDate
    ''' override everything else.
    ''' </summary>
    Protected Overridable Sub OnInitializeTimeoutDuration(ByVal context As System.Workflow.ComponentModel.ActivityExecutionContext)
        ' Reset to the default first, so a value assigned to TimeoutDuration before initialization
        ' is not used.
        TimeoutDuration = DefaultTimeoutDuration

        If Not String.IsNullOrEmpty(DelayName) Then
            Dim delaySvc As DelayConfigurationService = context.GetService(Of DelayConfigurationService)()

            If delaySvc IsNot Nothing Then
                ' Whatever the service returns replaces the duration unconditionally.
                TimeoutDuration = delaySvc.GetDurationForDelayName(DelayName, DefaultTimeoutDuration)
            Else
                ' Without the service the default stays in force, and only a trace warning is
                ' written.
                Trace.TraceWarning("ConfigurableDelayActivity: DelayConfigurationService is not available on workflow runtime. Default timeout configuraties will be used!")
            End If
        End If

        ' raise the event
        RaiseGenericEvent(Of EventArgs)(InitializeTimeoutDurationEvent, Me, EventArgs.Empty)

        ' Wenn EndDate Breich definiert wurde, dann überschreibe TimoutDuration
        If Not Me.EndDate = String.Empty Then
            ' EndDate is local time, so it is compared with local Now. The resulting span is then
            ' added to UtcNow below to give the absolute end.
            TimeoutDuration = Me.EndDateAsDate - Now
            ' An end date in the past gives a negative span. It is clamped to zero, so the first
            ' timer is set for the current moment.
            If TimeoutDuration.TotalSeconds < 0 Then
                TimeoutDuration = New TimeSpan(0)
            End If
        End If

        ' Fixed once here; every later interval counts toward this instant.
        _expiredUtc = DateTime.UtcNow.Add(TimeoutDuration)
        _initialized = True
    End Sub

    ''' <summary>
    ''' Example: 100 days left gives UtcNow plus 47 days, while 10 days left returns _expiredUtc
    ''' unchanged. An end that has already passed is also returned unchanged.
    ''' </summary>
    Private Function GetNextIntervalExpired() As DateTime
        Dim _expires As DateTime = _expiredUtc
        Dim _interval As TimeSpan = _expiredUtc.Subtract(DateTime.UtcNow)
        If _interval > ConfigurableDelayActivity.MAX_INTERVAL_DURATION Then
            Trace.TraceInformation("Correcting timer interval from {0} to {1}.", _interval, ConfigurableDelayActivity.MAX_INTERVAL_DURATION)
            _expires = DateTime.UtcNow.Add(ConfigurableDelayActivity.MAX_INTERVAL_DURATION)
        Else
            Trace.TraceInformation("Using safe timer interval {0}.", _interval)
        End If

        Return _expires
    End Function

    Private Sub AddTimerSubscription(ByVal subscriptionId As Guid, ByVal workflowInstanceId As Guid, ByVal expiresAt As DateTime)
        Dim _activity As Activity = Me
        ' Timer subscriptions live in TimerCollectionProperty of the root activity, so this loop
        ' climbs Parent until it reaches the root.
        While _activity.Parent IsNot Nothing
            _activity = _activity.Parent
        End While

        Dim subscriptions As System.Workflow.Runtime.TimerEventSubscriptionCollection = CType(_activity.GetValue(System.Workflow.Runtime.TimerEventSubscriptionCollection.TimerCollectionProperty), System.Workflow.Runtime.TimerEventSubscriptionCollection)
        Dim subscription As New System.Workflow.Runtime.TimerEventSubscription(subscriptionId, workflowInstanceId, expiresAt)

        ' Stored under SubscriptionID, the key RemoveTimerSubscription uses.
        subscriptions.Add(subscription)
    End Sub

    Private Sub RemoveTimerSubscription(ByVal subscriptionId As Guid)
        Dim _activity As Activity = Me
        While _activity.Parent IsNot Nothing
            _activity = _activity.Parent
        End While

        Dim subscriptions As System.Workflow.Runtime.TimerEventSubscriptionCollection = CType(_activity.GetValue(System.Workflow.Runtime.TimerEventSubscriptionCollection.TimerCollectionProperty), System.Workflow.Runtime.TimerEventSubscriptionCollection)
        ' Mirrors AddTimerSubscription: it finds the same root collection and removes the entry by
        ' id.
        subscriptions.Remove(subscriptionId)
    End Sub

End Class
