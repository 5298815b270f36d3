' Looks up the BRAND_BEAUF values of t_objekt in the "FM" data source for the key held in RkvIds
' and writes them to PNRs as the activity's result. Both are workflow dependency properties, so a
' workflow can bind RkvIds from an earlier activity and read PNRs after Execute has run. Execute
' returns Closed on every path that does not throw.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetBrandschutzBeauftragter
    Inherits Activity

    Public Shared RkvIdsProperty As DependencyProperty = DependencyProperty.Register("RkvIds", GetType(System.String), GetType(GetBrandschutzBeauftragter), New PropertyMetadata(""))
    Public Shared PNRsProperty As DependencyProperty = DependencyProperty.Register("PNRs", GetType(System.String), GetType(GetBrandschutzBeauftragter), New PropertyMetadata(""))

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
        Dim _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GetBrandschutzBeauftragter))
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        ' Without the configuration service no query runs, and PNRs keeps the value it already
        ' had, which is "" by default.
        If _ConfigService IsNot Nothing Then
            Dim _FMds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            ' A six-character key is matched against LIEGID alone and can hit several rows. A key
            ' of any other length is compared with LIEGID, a hyphen and OBJID joined, for example
            ' "123456-01".
            If RkvIds.Length = 6 Then
                ' Single quotes in RkvIds are doubled in both queries, so the value stays one SQL
                ' string literal.
                Dim _tab As DataTable = _FMds.RunQuery("SELECT BRAND_BEAUF from t_objekt WHERE LIEGID = '" & RkvIds.Replace("'", "''") & "'")
                Dim _retval As String = ""
                For Each row As DataRow In _tab.Rows
                    If Not IsDBNull(row("brand_beauf")) Then
                        ' Row values are joined with ";" between them, as PNR lists are, and
                        ' NULL values are skipped.
                        If _retval <> "" Then _retval &= ";"
                        _retval &= row("brand_beauf").ToString()
                    End If
                Next
                PNRs = _retval
            Else
                PNRs = _FMds.GetValue("SELECT BRAND_BEAUF from t_objekt WHERE LIEGID + '-' + OBJID = '" & RkvIds.Replace("'", "''") & "'")
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
