Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel 
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization

''' <summary>
''' Serializable lets the runtime persist the activity's state along with the workflow.
''' </summary>
<Serializable()> _
Public Class CopyDocumentFromTicketToAuftrag
    Inherits Activity

    ''' <summary>
    ''' Excluded from persistence. It is reassigned inside the service check before the Try, so the
    ''' Catch has a logger even after the workflow is reloaded.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As log4net.ILog

    ''' <summary>
    ''' PropertyMetadata("") makes an unset ID read as an empty string instead of Nothing.
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(System.String), GetType(CopyDocumentFromTicketToAuftrag), New PropertyMetadata(""))
    Public Shared AuftragsIDProperty As DependencyProperty = DependencyProperty.Register("AuftragsID", GetType(System.String), GetType(CopyDocumentFromTicketToAuftrag), New PropertyMetadata(""))

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Kept as text and converted with CInt only at execution. For example, "42" becomes 42, and
    ''' "abc" throws an exception that is then logged.
    ''' </summary>
    Public Property TicketID() As String
        Get
            Return CType(MyBase.GetValue(CopyDocumentFromTicketToAuftrag.TicketIDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CopyDocumentFromTicketToAuftrag.TicketIDProperty, value)
        End Set
    End Property

    Public Property AuftragsID() As String
        Get
            Return CType(MyBase.GetValue(CopyDocumentFromTicketToAuftrag.AuftragsIDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(CopyDocumentFromTicketToAuftrag.AuftragsIDProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' Looks up the configuration service through the execution context. The result is Nothing
        ' if the service is not available there.
        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cs IsNot Nothing Then
            ' Gets the data source under the key "FM", creating it if needed, and passes it to the
            ' business-layer call.
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(CopyDocumentFromTicketToAuftrag))
            Try
                ' TicketID and AuftragsID default to "". CInt then throws and the exception is
                ' only logged. Without DefaultConfigurationService the activity does nothing. It
                ' closes in every case.
                TORTERIO.BLL.FMTicketLayer.AddDocsToAuftrag(ds, CInt(TicketID), CInt(AuftragsID))
            Catch ex As Exception
                ' ex.ToString() puts the type, message and stack trace into the message, and the
                ' exception is also passed to the logger. Because the exception is caught here,
                ' the workflow does not see the failure.
                Me.Log.Error(ex.ToString(), ex)
            End Try
        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class
