' Runs an activity the way the host joins it: under a BaseSequentialWorkflowActivity root, in the
' WorkflowRuntime stand-in with the project's DefaultConfigurationService, in a data folder of
' tests/data whose db/fm.xml is the database. Records what the data source and loggers logged.
Imports System.IO
Imports System.Workflow.Runtime
Imports log4net.Appender
Imports log4net.Core

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestHost
    Private ReadOnly s_Memory As New MemoryAppender()

    Sub New()
        ' Under Mono the first HttpUtility call would otherwise swap in the web configuration
        ' system, and later runs would find no DatasourceConfiguration section.
        System.Web.Util.HttpEncoder.Current = New System.Web.Util.HttpEncoder()
        log4net.Config.BasicConfigurator.Configure(s_Memory)
    End Sub

    ''' <summary>Runs the activity (or a whole workflow root) in tests/data/dataFolder.</summary>
    Public Function Run(activity As Activity, Optional dataFolder As String = "basic", Optional prepare As Action(Of BaseSequentialWorkflowActivity) = Nothing) As BaseSequentialWorkflowActivity
        Dim root As BaseSequentialWorkflowActivity = TryCast(activity, BaseSequentialWorkflowActivity)
        If root Is Nothing Then
            root = New BaseSequentialWorkflowActivity()
            root.Activities.Add(activity)
        End If
        If prepare IsNot Nothing Then prepare(root)
        KeepClientConfiguration()
        ' Every run starts from its data file: the data source keeps one in-memory database per file.
        CType(GetType(TORTERIO.XMLStructure.TORTERIODataSource).GetField("s_Databases", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), IDictionary).Clear()
        Environment.CurrentDirectory = DataPath(dataFolder)
        s_Memory.Clear()
        Using runtime As New WorkflowRuntime()
            runtime.AddService(New DefaultConfigurationService())
            runtime.AddService(New DelayConfigurationService())
            runtime.StartRuntime()
            runtime.CreateWorkflow(root).Start()
        End Using
        Return root
    End Function

    ''' <summary>
    ''' Under Mono a SOAP proxy (System.Web.Services) of an earlier run installs the web
    ''' configuration system, which in the xunit AppDomain no longer finds Tests.dll.config; the
    ''' client one is put back so that DefaultConfigurationService finds its section.
    ''' </summary>
    Private Sub KeepClientConfiguration()
        Dim field = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Dim client = GetType(System.Configuration.ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem")
        If field IsNot Nothing AndAlso client IsNot Nothing AndAlso Not client.IsInstanceOfType(field.GetValue(Nothing)) Then field.SetValue(Nothing, Activator.CreateInstance(client, True))
    End Sub

    Public Function DataPath(dataFolder As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", dataFolder)
    End Function

    ''' <summary>The statements the data source logged in the last run that contain every fragment.</summary>
    Public Function Statements(ParamArray fragments As String()) As List(Of String)
        Return Logged("TORTERIO.XMLStructure.TORTERIODataSource").Select(Function(e) e.RenderedMessage).Where(Function(s) fragments.All(Function(f) s.Contains(f))).ToList()
    End Function

    Public Function Logged(Optional loggerName As String = Nothing) As List(Of LoggingEvent)
        Return s_Memory.GetEvents().Where(Function(e) loggerName Is Nothing OrElse e.LoggerName = loggerName).ToList()
    End Function
End Module
