' Resolves the PNRs for the RkvIds key through FMCommon.GetObjManInt on the "FM" data source and
' writes the result to PNRs. Both properties are registered without default metadata, so they read
' as Nothing until set or bound. Without the configuration service, PNRs is left unchanged and the
' activity still closes.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetObjMgmtIntern
    Inherits Activity

    Public Shared RkvIdsProperty As DependencyProperty = DependencyProperty.Register("RkvIds", GetType(System.String), GetType(GetObjMgmtIntern))
    Public Shared PNRsProperty As DependencyProperty = DependencyProperty.Register("PNRs", GetType(System.String), GetType(GetObjMgmtIntern))

    Public Property RkvIds As String
        Get
            Return GetValue(RkvIdsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RkvIdsProperty, value)
        End Set
    End Property

    Public Property PNRs As String
        Get
            Return GetValue(PNRsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PNRsProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigService IsNot Nothing Then
            Dim _FMds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            ' RkvIds is passed as given, without the splitting or shortening done in the other PNR
            ' lookups.
            PNRs = FMCommon.GetObjManInt(_FMds, RkvIds)
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
