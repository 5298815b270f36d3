' Workflow activity that calls a JSON API endpoint and puts the response into a database table.
' Its settings live in workflow dependency properties, and the password is encrypted when
' assigned. Execute gets the "FM" data source from the DefaultConfigurationService and builds an
' APIRequest from EndpointURL and EndpointTable. It then lets the request pull data through an
' APIConsumer holding the resolved credentials. Failures are logged, and the activity completes
' either way.
Imports TORTERIO.BLL.API
Imports TORTERIO.Crypto
Imports TORTERIO.XMLStructure
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel.WorkflowStatus

<Serializable> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class JsonToTable
    Inherits Activity

#Region " Activity Initialization "

    Public Sub New()
        MyBase.New()
        'This call is required by the Workflow Designer.
        Me.InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Me.Name = "JsonToTable"
    End Sub

#End Region

#Region "Properties"

    Public Property EndpointName() As String
        Get
            Return CStr(Me.GetValue(EndpointNameProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(EndpointNameProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Each public setting is backed by a registered DependencyProperty and accessed through
    ''' GetValue/SetValue, so the workflow runtime holds the value rather than a plain field.
    ''' </summary>
    Public Shared EndpointNameProperty As DependencyProperty = DependencyProperty.Register("EndpointName", GetType(String), GetType(JsonToTable))


    Public Property EndpointURL() As String
        Get
            Return CStr(Me.GetValue(EndpointURLProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(EndpointURLProperty, value)
        End Set
    End Property
    Public Shared EndpointURLProperty As DependencyProperty = DependencyProperty.Register("EndpointURL", GetType(String), GetType(JsonToTable))

    Public Property EndpointTable() As String
        Get
            Return CStr(Me.GetValue(EndpointTableProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(EndpointTableProperty, value)
        End Set
    End Property
    Public Shared EndpointTableProperty As DependencyProperty = DependencyProperty.Register("EndpointTable", GetType(String), GetType(JsonToTable))


    Public Property UserName() As String
        Get
            Return CStr(Me.GetValue(UserNameProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(UserNameProperty, value)
        End Set
    End Property
    Public Shared UserNameProperty As DependencyProperty = DependencyProperty.Register("UserName", GetType(String), GetType(JsonToTable))


    ''' <summary>
    ''' The getter returns the stored encrypted text, not the original password, and that encrypted
    ''' value is what Execute passes to GetCredentials.
    ''' </summary>
    Public Property Password() As String
        Get
            Return CStr(Me.GetValue(PasswordProperty))
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing is ignored and keeps the previously stored value; any other value
            ' is encrypted with a fixed key and salt before storing.
            If value Is Nothing Then
                Return
            Else
                Me.SetValue(PasswordProperty, AESCrypto.EncryptByPassword(value, "<PASSWORD_KEY>", "<PASSWORD_SALT>"))
            End If
        End Set
    End Property
    Public Shared PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(JsonToTable))

    Public Property UseDefaultUser() As Boolean
        Get
            Return CBool(Me.GetValue(UseDefaultUserProperty))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(UseDefaultUserProperty, value)
        End Set
    End Property
    Public Shared UseDefaultUserProperty As DependencyProperty = DependencyProperty.Register("UseDefaultUser", GetType(Boolean), GetType(JsonToTable))

    Private Property endpoint As APIRequest

    Private Property realpasswort As String

#End Region

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        Dim cfgService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' Without the configuration service or the FM data source, the activity does nothing and
        ' still closes.
        If Not cfgService Is Nothing Then

            Dim ds As TORTERIODataSource = cfgService.GetOrCreateDatasource("FM")


            If Not ds Is Nothing Then

                Try

                    'JSON URL ausführen
                    'Response empfangen und in Tabelle rein werfen


                    Dim endpoint As New APIRequest(New Uri(EndpointURL), EndpointTable, ds)
                    ' GetCredentials picks the credentials from UseDefaultUser, UserName and the
                    ' encrypted Password.
                    Dim consumer As New APIConsumer(ds, "", TORTERIO.BLL.API.APIConsumer.GetCredentials(UseDefaultUser, UserName, Password))
                    endpoint.GetData(consumer, False)

                Catch ex As Exception
                    ' Any failure, including an EndpointURL the Uri constructor rejects, is logged
                    ' with HttpClientHandler as the source type and is not rethrown.
                    LogHandler.LogError(GetType(System.Net.Http.HttpClientHandler), ex.ToString)
                End Try

            End If

        End If

        ' Always reports Closed, so the workflow moves past this activity whether or not data was
        ' retrieved.
        Return ActivityExecutionStatus.Closed

    End Function


End Class
