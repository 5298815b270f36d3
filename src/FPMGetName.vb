' Workflow activity that, when run, finds the element that raised the current workflow event and
' exposes its NAME_EXPR value and the result of DBLayer.SelectKMStand as the bindable properties
' Fahrzeug and Kilometer. Execute gets the configuration service from the runtime, opens the "FM"
' data source, reads the sender id from the hosting workflow, and completes in a single step.
Imports DOX.Framework.Core
Imports DOX.Module.Fuhrpark
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class FPMGetName
    Inherits System.Workflow.ComponentModel.Activity

#Region "Data"
    ''' <summary>
    ''' NonSerialized keeps this collection out of persisted activity state; Execute fills it again
    ''' from the workflow each time it runs.
    ''' </summary>
    <NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Values are kept in the activity's dependency-property store instead of a field, which lets
    ''' other activities bind to them; the registered name must match the CLR property name.
    ''' </summary>
    Public Shared FahrzeugProperty As System.Workflow.ComponentModel.DependencyProperty = _
        System.Workflow.ComponentModel.DependencyProperty.Register("Fahrzeug", GetType(System.String), GetType(FPMGetName))
    Public Shared KilometerProperty As System.Workflow.ComponentModel.DependencyProperty = _
        System.Workflow.ComponentModel.DependencyProperty.Register("Kilometer", GetType(System.String), GetType(FPMGetName))

#End Region


#Region "Properties"
    ''' <summary>
    ''' ReadOnly only locks the value in the designer's property grid; Execute still assigns it in
    ''' code.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    Public Property Fahrzeug() As String
        Get
            Return CType(MyBase.GetValue(FahrzeugProperty), String)
        End Get
        Set(value As String)
            MyBase.SetValue(FahrzeugProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property Kilometer() As String
        Get
            Return CType(MyBase.GetValue(KilometerProperty), String)
        End Get
        Set(value As String)
            MyBase.SetValue(KilometerProperty, value)
        End Set
    End Property


#End Region

#Region "Methods"
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' Without the configuration service the whole lookup is skipped and the activity still
        ' closes, leaving both outputs at their previous values.
        Dim config As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If config IsNot Nothing Then

            Dim _datasource As TORTERIODataSource
            _datasource = config.GetOrCreateDatasource("FM")
            Dim _base As IBaseWorkflowActivity
            _base = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If _base IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(_base)
            End If
            ' Two-step lookup: SelectElement turns the sender id into an element, and
            ' SelectFullElement loads that element's full row, from which the NAME_EXPR column is
            ' read.
            Dim _row As System.Data.DataRow = DataElements.SelectFullElement(_datasource, _
                                                                    DataElements.SelectElement(_datasource, _
                                                                        New HID(_base.EventSenderId), ""))
            Fahrzeug = CStr(_row.Item("NAME_EXPR"))
            Kilometer = CStr(DBLayer.SelectKMStand(_datasource, _base.EventSenderId))


        End If

        ' Closed tells the runtime the activity finished synchronously, with nothing left pending.
        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function
#End Region

End Class
