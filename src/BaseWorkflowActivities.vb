' Two workflow base classes, one sequential and one state machine, expose the same event and
' context values through IBaseWorkflowActivity. Calling code can therefore set and read them
' without knowing which workflow shape it holds. Every value lives in a workflow dependency
' property registered once per owning class, and each CLR property only forwards to GetValue and
' SetValue, so the workflow runtime can store and bind the values per instance. The sequential
' class also hooks context unload. It takes the configuration service from the runtime's provider
' and closes the connection of each data source listed in its Datasources entries, which are
' SqlDatasourceConfiguration items.
Imports System.Workflow.ComponentModel
Imports System.ComponentModel

Imports TORTERIODataSource = TORTERIO.XMLStructure.TORTERIODataSource
Imports System.Xml

Imports log4net
Imports System.Xml.Serialization
Imports System.Collections.Specialized
Imports System.Workflow.Activities

''' <summary>
''' Sequential base class. The DependencyProperty fields are Shared, but SetValue stores values on
''' the activity instance, so two running instances never see each other's Bereich, event data or
''' TagData.
''' </summary>
Public Class BaseSequentialWorkflowActivity
    Inherits System.Workflow.Activities.SequentialWorkflowActivity
    Implements IBaseWorkflowActivity
    ''' <summary>
    ''' Diese Eigenschaft stellt den Bereich des FM-Systems dar, in welchem das Objekt angelegt werden soll
    ''' </summary>
    Public Shared BereichProperty As DependencyProperty = DependencyProperty.Register("Bereich", GetType(String), GetType(BaseSequentialWorkflowActivity))
    ''' <summary>
    ''' The name passed to Register matches the CLR property name ("Bereich" here), so designer
    ''' serialization can pair the dependency property with its property. Renaming one without the
    ''' other breaks that pairing.
    ''' </summary>
    <Description("Bereich des FM-Systems")> _
    <Category("Basiseigenschaften")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Bereich() As String Implements IBaseWorkflowActivity.Bereich
        Get
            Return CStr(GetValue(BereichProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BereichProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each property is registered against this class as owner. The state machine class below
    ''' registers properties with the same names against itself, and the two registrations stay
    ''' separate.
    ''' </summary>
    Public Shared SubBereichProperty As DependencyProperty = DependencyProperty.Register("SubBereich", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("SubBereich des FM-Systems")> _
    <Category("Basiseigenschaften")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property SubBereich() As String Implements IBaseWorkflowActivity.SubBereich
        Get
            Return CStr(GetValue(SubBereichProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SubBereichProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EventSenderId and EventSenderId2 are two independent strings, and nothing in these classes
    ''' links or checks one against the other.
    ''' </summary>
    Public Shared EventSenderIdProperty As DependencyProperty = DependencyProperty.Register("EventSenderId", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("Event des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventSenderId() As String Implements IBaseWorkflowActivity.EventSenderId
        Get
            Return CStr(GetValue(EventSenderIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventSenderIdProperty, value)
        End Set
    End Property

    Public Shared EventSenderId2Property As DependencyProperty = DependencyProperty.Register("EventSenderId2", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("Event des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventSenderId2() As String Implements IBaseWorkflowActivity.EventSenderId2
        Get
            Return CStr(GetValue(EventSenderId2Property))
        End Get
        Set(ByVal value As String)
            SetValue(EventSenderId2Property, value)
        End Set
    End Property

    ''' <summary>
    ''' EventId is kept as a String, not a number, so any conversion is left to the code that reads
    ''' it.
    ''' </summary>
    Public Shared EventIdProperty As DependencyProperty = DependencyProperty.Register("EventId", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("EventId des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventId() As String Implements IBaseWorkflowActivity.EventId
        Get
            Return CStr(GetValue(EventIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EventParam and TagData carry a NameValueCollection rather than a string, so several
    ''' key/value pairs travel together. A key added twice keeps both values, and Get returns them
    ''' joined by commas.
    ''' </summary>
    Public Shared EventParamProperty As DependencyProperty = DependencyProperty.Register("EventParam", GetType(NameValueCollection), GetType(BaseSequentialWorkflowActivity))
    <Description("Eventparameter des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventParam() As NameValueCollection Implements IBaseWorkflowActivity.EventParam
        Get
            Return CType(GetValue(EventParamProperty), NameValueCollection)
        End Get
        Set(ByVal value As NameValueCollection)
            SetValue(EventParamProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EventParamType is a free string stored beside EventParam, and nothing here checks it against
    ''' the collection's contents.
    ''' </summary>
    Public Shared EventParamTypeProperty As DependencyProperty = DependencyProperty.Register("EventParamType", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("Event Typ des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventParamType() As String Implements IBaseWorkflowActivity.EventParamType
        Get
            Return CStr(GetValue(EventParamTypeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventParamTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CreateUserId is the only Integer-typed value. CInt converts the stored object back, so the
    ''' registered type and this cast must be changed together.
    ''' </summary>
    Public Shared CreateUserIdProperty As DependencyProperty = DependencyProperty.Register("CreateUserId", GetType(Integer), GetType(BaseSequentialWorkflowActivity))
    <Description("Benutzer Id")> _
    <Category("Diverses")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property CreateUserId() As Integer Implements IBaseWorkflowActivity.CreateUserId
        Get
            Return CInt(GetValue(CreateUserIdProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(CreateUserIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EventParamNative is held as a raw String beside the collection form in EventParam, and
    ''' neither class converts between the two.
    ''' </summary>
    Public Shared EventParamNativeProperty As DependencyProperty = DependencyProperty.Register("EventParamNative", GetType(String), GetType(BaseSequentialWorkflowActivity))
    <Description("Native XML Eventparameter des FM-Systems")> _
    <Category("Event")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property EventParamNative() As String Implements IBaseWorkflowActivity.EventParamNative
        Get
            Return CStr(GetValue(EventParamNativeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventParamNativeProperty, value)
        End Set
    End Property

    Public Shared TagDataProperty As DependencyProperty = DependencyProperty.Register("TagData", GetType(NameValueCollection), GetType(BaseSequentialWorkflowActivity))
    ''' <summary>
    ''' TagData is not filled from any event here. Per its Description it is a scratch collection
    ''' that the workflow can use during a run.
    ''' </summary>
    <Description("Zusatzdaten für Temporäre Zwecke")> _
    <Category("Diverses")> _
    Public Property TagData() As NameValueCollection Implements IBaseWorkflowActivity.TagData
        Get
            Return CType(GetValue(TagDataProperty), NameValueCollection)
        End Get
        Set(ByVal value As NameValueCollection)
            SetValue(TagDataProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each instance gets a fresh GUID string from this initializer, which runs before the body of
    ''' either constructor.
    ''' </summary>
    Private m_Id As String = System.Guid.NewGuid.ToString()

    ''' <summary>
    ''' The parameterless constructor gives TagData an empty collection, so callers can add entries
    ''' without a null check.
    ''' </summary>
    Public Sub New()
        TagData = New NameValueCollection
    End Sub

    ''' <summary>
    ''' Passes the name to the base activity. TagData is assigned only by the parameterless
    ''' constructor, so instances built through this one read Nothing from TagData until a
    ''' collection is assigned.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
     End Sub

    ''' <summary>
    ''' Runs when the runtime unloads this activity's execution context. The base handler runs
    ''' first, and then every data source named in the default configuration has its connection
    ''' closed, so connections are not held open across the unload.
    ''' </summary>
    Protected Overrides Sub OnActivityExecutionContextUnload(ByVal provider As System.IServiceProvider)
        MyBase.OnActivityExecutionContextUnload(provider)

        Try
            ' GetService returns Nothing when the host registered no DefaultConfigurationService.
            ' DirectCast accepts Nothing, and the If below then skips all cleanup.
            Dim dsCfg As DefaultConfigurationService = DirectCast(provider.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
            If Not dsCfg Is Nothing Then
                ' If DatasourceConfigurations or its Datasources array is Nothing, the member
                ' access or the For Each throws NullReferenceException, which the Catch turns into
                ' a log entry.
                For Each dsCfgn As SqlDatasourceConfiguration In dsCfg.DatasourceConfigurations.Datasources
                    ' The data source is fetched through the service by the configuration's Name.
                    ' An exception on one name leaves the loop, so the data sources after it are
                    ' not closed.
                    Dim ds As TORTERIODataSource = dsCfg.GetOrCreateDatasource(dsCfgn.Name)
                    ds.CloseConnection()
                Next
            End If
        Catch ex As Exception
            ' Errors are logged at Error level with a fixed message and not rethrown, so cleanup
            ' never makes the unload itself fail. The exception object is not passed to the
            ' logger.
            LogManager.GetLogger(GetType(BaseSequentialWorkflowActivity)).Error("BaseSequentialWorflowActivity - OnActivityExecutionContextUnload, Error while closing default DataSource Connection.")
        End Try
    End Sub

    ''' <summary>
    ''' Only forwards to the base, because connection cleanup happens in the unload override and not
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal provider As System.IServiceProvider)
        MyBase.OnClosed(provider)

    End Sub

End Class

''' <summary>
''' State machine counterpart. It exposes the same interface properties with the same names, types
''' and designer attributes, but it overrides no lifecycle method, so it closes no data sources on
''' unload.
''' </summary>
Public Class BaseStateMachineWorkflowActivity
    Inherits System.Workflow.Activities.StateMachineWorkflowActivity
    Implements IBaseWorkflowActivity

    ''' <summary>
    ''' Shared initializers run before the class is first used, so all dependency properties are
    ''' registered before any instance can call GetValue or SetValue.
    ''' </summary>
    Public Shared BereichProperty As DependencyProperty = DependencyProperty.Register("Bereich", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    Public Shared SubBereichProperty As DependencyProperty = DependencyProperty.Register("SubBereich", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    Public Shared EventSenderIdProperty As DependencyProperty = DependencyProperty.Register("EventSenderId", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    Public Shared EventSenderId2Property As DependencyProperty = DependencyProperty.Register("EventSenderId2", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    Public Shared EventIdProperty As DependencyProperty = DependencyProperty.Register("EventId", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    Public Shared EventParamProperty As DependencyProperty = DependencyProperty.Register("EventParam", GetType(NameValueCollection), GetType(BaseStateMachineWorkflowActivity))
    Public Shared EventParamTypeProperty As DependencyProperty = DependencyProperty.Register("EventParamType", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    'NEW 23-07-2007
    Public Shared CreateUserIdProperty As DependencyProperty = DependencyProperty.Register("CreateUserId", GetType(Integer), GetType(BaseStateMachineWorkflowActivity))

    ' Nativer Eventwert 
    Public Shared EventParamNativeProperty As DependencyProperty = DependencyProperty.Register("EventParamNative", GetType(String), GetType(BaseStateMachineWorkflowActivity))
    ''' <summary>
    ''' Here the GUID is assigned inside each constructor instead of by an initializer, which still
    ''' gives one new GUID per instance.
    ''' </summary>
    Private m_Id As String
    Public Shared TagDataProperty As DependencyProperty = DependencyProperty.Register("TagData", GetType(NameValueCollection), GetType(BaseStateMachineWorkflowActivity))

    ''' <summary>
    ''' As in the sequential class, only this constructor creates the empty TagData collection.
    ''' </summary>
    Public Sub New()
        TagData = New NameValueCollection
        m_Id = System.Guid.NewGuid.ToString()
     End Sub

    ''' <summary>
    ''' Passes the name to the base activity and assigns the GUID. TagData stays Nothing here until
    ''' a collection is assigned.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        m_Id = System.Guid.NewGuid.ToString()
     End Sub

    ''' <summary>
    ''' Each property below forwards to a dependency property declared above, and its Implements
    ''' clause maps it onto the interface member. Renaming one means changing the Register call, the
    ''' property and the interface together.
    ''' </summary>
    <Description("Bereich des FM-Systems")> _
    <Category("Basiseigenschaften")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property Bereich() As String Implements IBaseWorkflowActivity.Bereich
        Get
            Return CStr(GetValue(BereichProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BereichProperty, value)
        End Set
    End Property

    <Description("SubBereich des FM-Systems")> _
    <Category("Basiseigenschaften")> _
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property SubBereich() As String Implements IBaseWorkflowActivity.SubBereich
        Get
            Return CStr(GetValue(SubBereichProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SubBereichProperty, value)
        End Set
    End Property

    <Description("Event des FM-Systems")> _
        <Category("Event")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property EventSenderId() As String Implements IBaseWorkflowActivity.EventSenderId
        Get
            Return CStr(GetValue(EventSenderIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventSenderIdProperty, value)
        End Set
    End Property

    <Description("Event des FM-Systems")> _
        <Category("Event")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property EventSenderId2() As String Implements IBaseWorkflowActivity.EventSenderId2
        Get
            Return CStr(GetValue(EventSenderId2Property))
        End Get
        Set(ByVal value As String)
            SetValue(EventSenderId2Property, value)
        End Set
    End Property

    <Description("EventId des FM-Systems")> _
        <Category("Event")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property EventId() As String Implements IBaseWorkflowActivity.EventId
        Get
            Return CStr(GetValue(EventIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventIdProperty, value)
        End Set
    End Property

    <Description("Eventparameter des FM-Systems")> _
        <Category("Event")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property EventParam() As NameValueCollection Implements IBaseWorkflowActivity.EventParam
        Get
            Return CType(GetValue(EventParamProperty), NameValueCollection)
        End Get
        Set(ByVal value As NameValueCollection)
            SetValue(EventParamProperty, value)
        End Set
    End Property

    <Description("Event Typ des FM-Systems")> _
        <Category("Event")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property EventParamType() As String Implements IBaseWorkflowActivity.EventParamType
        Get
            Return CStr(GetValue(EventParamTypeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventParamTypeProperty, value)
        End Set
    End Property

    '23-07-2007
    <Description("Benutzer Id")> _
        <Category("Diverses")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property CreateUserId() As Integer Implements IBaseWorkflowActivity.CreateUserId
        Get
            ' CInt converts the stored object back to Integer, matching the Integer type given to
            ' Register for CreateUserIdProperty.
            Return CInt(GetValue(CreateUserIdProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(CreateUserIdProperty, value)
        End Set
    End Property

    <Description("Native XML Eventparameter des FM-Systems")> _
       <Category("Event")> _
       <Browsable(True)> _
       <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
       Public Property EventParamNative() As String Implements IBaseWorkflowActivity.EventParamNative
        Get
            Return CStr(GetValue(EventParamNativeProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EventParamNativeProperty, value)
        End Set
    End Property

    <Description("Zusatzdaten für Temporäre Zwecke")> _
        <Category("Diverses")> _
        <Browsable(True)> _
        <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
        Public Property TagData() As NameValueCollection Implements IBaseWorkflowActivity.TagData
        Get
            ' Returns the collection the parameterless constructor created, or whatever was last
            ' assigned.
            Return CType(GetValue(TagDataProperty), NameValueCollection)
        End Get
        Set(ByVal value As NameValueCollection)
            SetValue(TagDataProperty, value)
        End Set
    End Property
End Class
