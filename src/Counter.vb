' Keeps a named counter per event in the data layer. Execute resolves the event id, using its own
' EventID or the workflow's. It then clears the counter, saves Start when no counter exists, or
' saves the stored value plus Increment. Dict reads the same counter without changing it and
' returns it as a one-entry dictionary, falling back to Start when nothing is stored.
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel 
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.ComponentModel
Imports System.Workflow.Activities
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom
Imports System.Collections.Generic

<Serializable()> _
Public Class Counter
    Inherits Activity

    ''' <summary>
    ''' Defaults: Key "Count", EventID empty (which means the workflow's event id), Start 1,
    ''' Increment 1, ClearCount False.
    ''' </summary>
    Public Shared KeyProperty As DependencyProperty = DependencyProperty.Register("Key", GetType(System.String), GetType(Counter), New PropertyMetadata("Count"))
    Public Shared EventIDProperty As DependencyProperty = DependencyProperty.Register("EventID", GetType(System.String), GetType(Counter), New PropertyMetadata(String.Empty))
    Public Shared StartProperty As DependencyProperty = DependencyProperty.Register("Start", GetType(System.Int32), GetType(Counter), New PropertyMetadata(1))
    Public Shared IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(System.Int32), GetType(Counter), New PropertyMetadata(1))
    Public Shared ClearCountProperty As DependencyProperty = DependencyProperty.Register("ClearCount", GetType(System.Boolean), GetType(Counter), New PropertyMetadata(False))

    <NonSerialized()> Private m_Dict As New Dictionary(Of String, Integer)

    Public ReadOnly Property Dict() As Dictionary(Of String, Integer)
        Get
            ' Reads from the shared data source on WorkflowHelper, not from the one Execute gets
            ' through DefaultConfigurationService.
            Dim oContext As XMLStructure.TORTERIODataSource = WorkflowHelper.m_ds
            Dim row As DataRow = Nothing

            Dim _system As Activity
            ' System != empty (Dataguid)
            _system = Me.Parent
            ' Climbs from the parent to the root activity. When EventID is empty, the root is cast
            ' to IBaseWorkflowActivity to supply its EventId.
            While _system.Parent IsNot Nothing
                _system = _system.Parent
            End While

            ' A new dictionary is built on every read, so it holds at most one entry, under Key.
            Dim oList As New Dictionary(Of String, Integer)
            If Not _system Is Nothing Then
                Dim eventId As String = Me.EventID
                If eventId = String.Empty Then
                    eventId = DirectCast(_system, TORTERIO.PM.BasicActivities.IBaseWorkflowActivity).EventId
                End If
                ' Example: a stored CounterValue of 5 returns Key mapped to 5. With no stored row
                ' and Start 1, it returns Key mapped to 1.
                row = TORTERIO.BLL.FMCommon.GetCounter(oContext, eventId, Key)
                If Not row Is Nothing Then
                    If Not oList.Keys.Contains(Key) Then
                        oList.Add(Key, row.Item("CounterValue"))
                    Else
                        oList.Item(Key) = row.Item("CounterValue")
                    End If
                Else
                    If Not oList.Keys.Contains(Key) Then
                        oList.Add(Key, Start)
                    Else
                        oList.Item(Key) = Start
                    End If

                End If
            End If
            Return oList
        End Get
    End Property

    Public Property Key() As String
        Get
            Return CStr(MyBase.GetValue(Counter.KeyProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Counter.KeyProperty, value)
        End Set
    End Property

    Public Property EventID() As String
        Get
            Return CStr(MyBase.GetValue(Counter.EventIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Counter.EventIDProperty, value)
        End Set
    End Property

    Public Property Start() As Integer
        Get
            Return CInt(MyBase.GetValue(Counter.StartProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(Counter.StartProperty, value)
        End Set
    End Property

    Public Property Increment() As Integer
        Get
            Return CInt(MyBase.GetValue(Counter.IncrementProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(Counter.IncrementProperty, value)
        End Set
    End Property
    Public Property ClearCount() As Boolean
        Get
            Return CBool(MyBase.GetValue(Counter.ClearCountProperty))
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(Counter.ClearCountProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = cs.GetOrCreateDatasource("FM")

        Dim dr As DataRow = Nothing
        Dim oWorkflow As IBaseWorkflowActivity
        oWorkflow = WorkflowHelper.GetWorkflowFromContext(executionContext)
        ' Without a workflow in the context the counter is left untouched, and the activity still
        ' closes.
        If Not oWorkflow Is Nothing Then
            ' An empty EventID is replaced by the workflow's EventId and written back to the
            ' property, so it stays set on this activity afterwards.
            If EventID = String.Empty Then
                EventID = oWorkflow.EventId
            End If
            If ClearCount = False Then
                ' Example: a stored value of 3 with Increment 2 is saved as 5 against the existing
                ' row's ID. With no row, Start is saved with ID 0.
                dr = TORTERIO.BLL.FMCommon.GetCounter(ds, EventID, Key)
                If Not dr Is Nothing Then
                    TORTERIO.BLL.FMCommon.SaveCounter(ds, EventID, Key, dr.Item("CounterValue") + Increment, "", dr.Item("ID"))
                Else
                    TORTERIO.BLL.FMCommon.SaveCounter(ds, EventID, Key, Start, "", 0)
                End If
            Else
                ' ClearCount takes precedence, so the counter is cleared and not incremented in
                ' this run.
                TORTERIO.BLL.FMCommon.ClearCounter(ds, EventID, Key)
            End If
        End If

        Return ActivityExecutionStatus.Closed

    End Function

End Class
