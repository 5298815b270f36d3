Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL

''' <summary>
''' Collects the PNR of each person responsible for Kategorie and RkvId into PNRs, as a
''' semicolon-terminated list.
''' </summary>
<Serializable()> _
Public Class GetObjektVerantwortlicher
    Inherits Activity

    ''' <summary>
    ''' Registered with an empty-string default, so an unbound RkvId or Kategorie is passed to the
    ''' lookup as "" rather than Nothing.
    ''' </summary>
    Public Shared RkvIdProperty As DependencyProperty = DependencyProperty.Register("RkvId", GetType(System.String), GetType(GetObjektVerantwortlicher), New PropertyMetadata(""))
    Public Shared KategorieProperty As DependencyProperty = DependencyProperty.Register("Kategorie", GetType(System.String), GetType(GetObjektVerantwortlicher), New PropertyMetadata(""))
    ''' <summary>
    ''' PNRs also starts as "", so a fresh activity's first appended entry has nothing in front of
    ''' it.
    ''' </summary>
    Public Shared PNRsProperty As DependencyProperty = DependencyProperty.Register("PNRs", GetType(System.String), GetType(GetObjektVerantwortlicher), New PropertyMetadata(""))

    ''' <summary>
    ''' Each property stores its value in the matching dependency property, so workflow bindings can
    ''' supply the inputs and read PNRs back.
    ''' </summary>
    Public Property RkvId As String
        Get
            Return GetValue(RkvIdProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RkvIdProperty, value)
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

    Public Property Kategorie As String
        Get
            Return GetValue(KategorieProperty)
        End Get
        Set(ByVal value As String)
            SetValue(KategorieProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GetEmpf))
        ' GetService returns Nothing when no DefaultConfigurationService is registered with the
        ' runtime; then the lookup is skipped and PNRs stays unchanged.
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigService IsNot Nothing Then
            ' Queries the "FM" data source by Kategorie and RkvId; every returned row must have a
            ' PNR column.
            Dim _tabVerantwortliche As DataTable = FMObjektLayer.GetObjektVerantwortlicheByKategorie(_ConfigService.GetOrCreateDatasource("FM"), Kategorie, RkvId)
            ' When no rows come back, PNRs keeps its prior value.
            For Each _objverantwortlicher As DataRow In _tabVerantwortliche.Rows
                ' Appends to the existing PNRs instead of replacing it, so any value already there
                ' is kept. Every entry, including the last, ends with ";", for example "A;B;".
                PNRs &= _objverantwortlicher("PNR") & ";"
            Next
        End If
        ' Returning Closed finishes the activity in one synchronous step, whether or not the
        ' lookup ran.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
