' Works out the recipient PNRs for a workflow step and writes them as one string to PNRs. Without
' an HID, it shortens the ";"-separated RkvIds and asks FMCommon for the PNRs of those keys and
' the groups in Gruppen. With an HID, it first collects user IDs for that hierarchy through
' DataSec.SelectUsers and then asks FMCommon by user ID and group instead. Both paths pass
' ExcludePNRs and ExcludeGroups along, and a non-empty result is then filtered by
' GetPNRsExludeInactive.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetEmpf
    Inherits Activity

    Public Shared RkvIdsProperty As DependencyProperty = DependencyProperty.Register("RkvIds", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))
    ''' <summary>
    ''' An RkvIdsLength of 0 (the default) or any negative value leaves RkvIds as given.
    ''' </summary>
    Public Shared RkvIdsLengthProperty As DependencyProperty = DependencyProperty.Register("RkvIdsLength", GetType(System.Int32), GetType(GetEmpf), New PropertyMetadata(0))
    Public Shared GruppenProperty As DependencyProperty = DependencyProperty.Register("Gruppen", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))
    Public Shared PNRsProperty As DependencyProperty = DependencyProperty.Register("PNRs", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))
    Public Shared ExcludePNRsProperty As DependencyProperty = DependencyProperty.Register("ExcludePNRs", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))
    Public Shared ExcludeGroupsProperty As DependencyProperty = DependencyProperty.Register("ExcludeGroups", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))
    Public Shared HIDProperty As DependencyProperty = DependencyProperty.Register("HID", GetType(System.String), GetType(GetEmpf), New PropertyMetadata(""))

    Public Property ExcludeGroups As String
        Get
            Return GetValue(ExcludeGroupsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExcludeGroupsProperty, value)
        End Set
    End Property

    Public Property RkvIds As String
        Get
            Return GetValue(RkvIdsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RkvIdsProperty, value)
        End Set
    End Property

    Public Property RkvIdsLength As Integer
        Get
            Return GetValue(RkvIdsLengthProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(RkvIdsLengthProperty, value)
        End Set
    End Property

    Public Property Gruppen As String
        Get
            Return GetValue(GruppenProperty)
        End Get
        Set(ByVal value As String)
            SetValue(GruppenProperty, value)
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

    Public Property ExcludePNRs As String
        Get
            Return GetValue(ExcludePNRsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExcludePNRsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Hierarchie-ID zur Ermittlung der anzugebenden Empfänger
    ''' </summary>
    Public Property HID As String
        Get
            Return GetValue(HIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(HIDProperty, value)
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(GetEmpf))
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        ' Without the configuration service nothing runs, and PNRs keeps its previous value.
        If _ConfigService IsNot Nothing Then
            Dim _FMds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            Dim _realRkvIds As String = ""
            ' A non-empty HID takes precedence, and RkvIds and RkvIdsLength are then ignored.
            If HID = "" Then
                If RkvIdsLength > 0 Then
                    ' Each key is cut to its first RkvIdsLength characters, and Left keeps shorter
                    ' keys whole. With a length of 6, "123456-01;654321-02" becomes
                    ' "123456;654321".
                    Dim _rkvIdList() As String = RkvIds.Split(New Char() {";"c})
                    For Each rkvid As String In _rkvIdList
                        _realRkvIds &= Left(rkvid, RkvIdsLength) & ";"
                    Next
                    ' Every trailing ";" is removed, including those left by empty entries at the
                    ' end of RkvIds.
                    _realRkvIds = _realRkvIds.TrimEnd(";"c)
                Else
                    _realRkvIds = RkvIds
                End If
                PNRs = FMCommon.GetPNRsFromProjectAndGroup(_FMds, _realRkvIds, Gruppen, ExcludePNRs, ExcludeGroups)
            Else
                Dim ips As Integer = 0
                ' ips is passed to SelectUsers and logged afterwards, together with the joined
                ' user IDs.
                Dim UserIDs As List(Of String) = DOX.Framework.Core.DataSec.SelectUsers(_FMds, HID, ips)
                _log.Info("Infopoint: " & ips)
                ' User IDs are joined with "," here, whereas RkvIds are separated by ";".
                Dim _uid As String = Join(UserIDs.ToArray, ",")
                _log.Info("UIDs: " & _uid)
                PNRs = FMCommon.GetPNRsFromHIDandGroup(_FMds, _uid, Gruppen, ExcludePNRs, ExcludeGroups)
            End If
            ' The inactive filter runs only on a non-empty result, so an empty PNRs stays "".
            If PNRs <> String.Empty Then
                PNRs = FMCommon.GetPNRsExludeInactive(_FMds, PNRs)
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
