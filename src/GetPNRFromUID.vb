' Converts the numeric user ID in UID into a PNR through FMCommon.GetPNRbyUID on the "FM" data
' source. It stores the result in PNR for later activities.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetPNRFromUID
    Inherits Activity

    Public Shared UIDProperty As DependencyProperty = DependencyProperty.Register("UID", GetType(System.String), GetType(GetPNRFromUID), New PropertyMetadata(""))
    Public Shared PNRProperty As DependencyProperty = DependencyProperty.Register("PNR", GetType(System.String), GetType(GetPNRFromUID), New PropertyMetadata(""))

    Public Property UID As String
        Get
            Return GetValue(UIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(UIDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly(True) only marks PNR as read-only in property browsers such as the workflow
    ''' designer. Execute still sets it through the setter.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    Public Property PNR As String
        Get
            Return GetValue(PNRProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PNRProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        ' Without the configuration service, PNR keeps its previous value, which is "" by default.
        If _ConfigService IsNot Nothing Then
            Dim _FMds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            ' UID is a string and goes through CInt, so it must hold a number. The default ""
            ' makes CInt throw.
            PNR = FMCommon.GetPNRbyUID(_FMds, CInt(UID))
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
