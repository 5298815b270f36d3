' Looks up the fire-safety contacts for one property or object, identified by RkvId, and writes
' them into output properties. Execute takes the "FM" data source from the
' DefaultConfigurationService and queries T_Brandschutz for BSBGA, BSW and Pers, then T_OBJEKT for
' BSB and BSBStv. Only the first row of each query is used. If a query returns no rows, the
' corresponding outputs keep their earlier or default values.
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Extensions
Imports log4net

<Serializable>
Public Class GetBSPersonen
    Inherits System.Workflow.ComponentModel.Activity

#Region "Dependency Properties"

    ''' <summary>
    ''' Each property defaults to an empty string through PropertyMetadata, so reading RkvId's
    ''' length does not fail when nothing was bound.
    ''' </summary>
    Public Shared RkvIdProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("RkvId", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))
    Public Shared BSBProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BSB", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))
    Public Shared BSBStvProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BSBStv", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))
    Public Shared BSBGAProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BSBGA", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))
    Public Shared BSWProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BSW", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))
    Public Shared PersProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Pers", GetType(System.String), GetType(GetBSPersonen), New PropertyMetadata(""))

#End Region

#Region "public Properties"

    Public Property RkvId() As String
        Get
            Return CStr(GetValue(RkvIdProperty))
        End Get
        Set(ByVal value As String)
            SetValue(RkvIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The ReadOnly attribute marks BSB and the other results as outputs in property designers;
    ''' Execute still assigns them through the setter.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property BSB() As String
        Get
            Return CStr(GetValue(BSBProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BSBProperty, value)
        End Set
    End Property

    <[ReadOnly](True)>
    Public Property BSBStv() As String
        Get
            Return CStr(GetValue(BSBStvProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BSBStvProperty, value)
        End Set
    End Property


    <[ReadOnly](True)>
    Public Property BSBGA() As String
        Get
            Return CStr(GetValue(BSBGAProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BSBGAProperty, value)
        End Set
    End Property


    <[ReadOnly](True)>
    Public Property BSW() As String
        Get
            Return CStr(GetValue(BSWProperty))
        End Get
        Set(ByVal value As String)
            SetValue(BSWProperty, value)
        End Set
    End Property


    <[ReadOnly](True)>
    Public Property Pers() As String
        Get
            Return CStr(GetValue(PersProperty))
        End Get
        Set(ByVal value As String)
            SetValue(PersProperty, value)
        End Set
    End Property
    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Everything happens only when the configuration service is available; either way the activity
    ''' reports Closed.
    ''' </summary>
    Protected Overrides Function Execute(executionContext As Workflow.ComponentModel.ActivityExecutionContext) As Workflow.ComponentModel.ActivityExecutionStatus

        Dim logger = LogManager.GetLogger(GetType(GetEmpf))

        Dim defaultconfigService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If defaultconfigService IsNot Nothing Then
            Dim ds As TORTERIODataSource = defaultconfigService.GetOrCreateDatasource("FM")
            Dim daten As DataTable
            ' A six-character id is matched against LIEGID alone. Any other length is compared
            ' with LIEGID, a hyphen and Objekt_ID, for example "123456-01".
            If RkvId.Length = 6 Then
                daten = ds.runquery("SELECT * FROM T_Brandschutz WHERE LIEGID = @rkvid", {ds.GetNewParameter("rkvid", RkvId)})
            Else
                daten = ds.runquery("SELECT * FROM T_Brandschutz WHERE LIEGID + '-' + Objekt_ID = @rkvid", {ds.GetNewParameter("rkvid", RkvId)})
            End If


            If Not daten Is Nothing AndAlso daten.Rows.Count > 0 Then
                BSBGA = daten.Rows(0)("BS_BSB_gesondert").ToString()
                BSW = daten.Rows(0)("BS_BsWart").ToString()
                Pers = daten.Rows(0)("PersErinnerung").ToString()
            End If
            ' This query always uses the composite form LIEGID + '-' + objid, whatever the length
            ' of RkvId.
            daten = ds.runquery("select * from T_OBJEKT where  LIEGID + '-' + objid = @rkvid", {ds.GetNewParameter("rkvid", RkvId)})

            ' The officer and deputy columns are copied as text from the first matching object
            ' row.
            If Not daten Is Nothing AndAlso daten.Rows.Count > 0 Then
                BSB = daten.Rows(0)("brand_beauf").ToString()
                BSBStv = daten.Rows(0)("brand_vertret").ToString()
            End If

        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
