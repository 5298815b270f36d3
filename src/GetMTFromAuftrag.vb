' Closes the maintenance instances assigned to the current Auftrag. Execute reads the Auftrag and
' the TagData options from the running workflow and walks the Auftrag's assignments. For each
' "MTID" entry whose instance is in an open-for-closing state, it may copy the TechBemerkung
' column into the instance comment. It then picks a processed date and an optional next date, and
' calls DBLayerWI.CloseMaintainInstance with the workflow's CreateUserId.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure.Common
Imports TORTERIO.BLL
Imports DOX.Framework.Core.ModuleLayers.WI
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class GetMTFromAuftrag
    Inherits Activity

    ''' <summary>
    ''' Both fields are filled from the workflow inside Execute. They are excluded from
    ''' serialization, so they are not kept when the activity is persisted.
    ''' </summary>
    <NonSerialized()> _
    Private m_Param As BLL.Auftrag
    <NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigService IsNot Nothing Then
            Dim _FMds As TORTERIODataSource = _ConfigService.GetOrCreateDatasource("FM")
            Dim _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Wartung))
            Dim _BasisWF As IBaseWorkflowActivity = TryCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If _BasisWF IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(_BasisWF)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(_BasisWF)
            End If
            ' Without an Auftrag nothing is closed. If the workflow is not an
            ' IBaseWorkflowActivity, the fields are not assigned in this run.
            If m_Param Is Nothing Then Return ActivityExecutionStatus.Closed
            Dim _tabAssign As DataTable = TORTERIO.BLL.FMAuftragsverwaltung.GetAssigns(_FMds, m_Param.ID)
            For Each _assrow As DataRow In _tabAssign.Rows
                ' Assignments with other keys are skipped. The VALUE of an MTID row is the
                ' instance ID, which is converted with CInt for the lookup.
                If _assrow("KEY").ToString() = "MTID" Then
                    Dim _mtrow As DataRow = DBLayerWI.SelectMaintainInstance(_FMds, CInt(_assrow("VALUE")))
                    ' Instances in any other state are left as they are.
                    If _mtrow("INS_STATE") = MTStates.OpenForClosing OrElse _mtrow("INS_STATE") = MTStates.windowOpenForClosing Then
                        Dim _BeginnDT As DateTime
                        Dim _ProcessedDate As DateTime? = Nothing
                        Dim _nextDateDT As DateTime? = Nothing

                        ''' prüfen, ob Bemerkung um Text des Technikers an Wartungsinstanzenkommentar angefügt werden soll
                        If Not m_TagData Is Nothing AndAlso Not m_TagData("BemerkungTechnikerToMTComment") Is Nothing AndAlso m_TagData("BemerkungTechnikerToMTComment").ToLower() = "true" Then
                            Dim _AuftragRowView As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(_FMds, m_Param.ID)
                            If _AuftragRowView IsNot Nothing AndAlso _AuftragRowView.Row.Table.Columns.Contains("TechBemerkung") Then
                                DBLayerWI.UpdateMaintainInstanceComment(_FMds, _assrow("VALUE"), _AuftragRowView.Item("TechBemerkung").ToString())
                            End If
                        End If
                        ''' prüfen, ob Erledigungsdatum für Processed Date genutzt werden soll, ansonsten Beginndatum
                        If Not m_TagData Is Nothing AndAlso Not m_TagData("UseErledigungsDTForProcessedDate") Is Nothing AndAlso m_TagData("UseErledigungsDTForProcessedDate").ToLower() = "true" Then
                            Dim _tmpDT As DateTime
                            If DateTime.TryParse(FMAuftragsverwaltung.GetAuftragFromID(_FMds, m_Param.ID).Item("Erledigungsdatum").ToString(), _tmpDT) Then
                                _ProcessedDate = _tmpDT
                            End If
                        Else
                            Dim _tabAuftrag As DataTable = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftraege(_FMds, m_Param.ID)
                            If _tabAuftrag IsNot Nothing AndAlso _tabAuftrag.Rows.Count > 0 Then
                                Dim _tmpDT As DateTime
                                If DateTime.TryParse(_tabAuftrag.Rows(0).Item("Beginndatum").ToString(), _tmpDT) Then
                                    _ProcessedDate = _tmpDT
                                End If
                            End If
                        End If

                        ' evt. Datenrückschreibung in die Leistungvereinbarung
                        _log.Info("CRUID: " & _BasisWF.CreateUserId)
                        Try
                            ' SetNextDateColumn names a column of the Auftrag row. If that column
                            ' does not exist, _nextDateDT stays Nothing.
                            If Not m_TagData Is Nothing AndAlso Not m_TagData("SetNextDateColumn") Is Nothing AndAlso m_TagData("SetNextDateColumn").ToString() <> String.Empty Then
                                Dim _NextDateColumnName As String = m_TagData("SetNextDateColumn")
                                Dim _ObjektRowView As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(_FMds, m_Param.ID)
                                If _ObjektRowView.Row.Table.Columns.Contains(_NextDateColumnName) Then
                                    _nextDateDT = _ObjektRowView.Item(_NextDateColumnName)
                                End If
                            End If
                        Catch ex As Exception
                            _log.Error(ex.ToString(), ex)
                        End Try

                        ' Called once for each qualifying instance, with the two flags fixed to
                        ' True and False.
                        DBLayerWI.CloseMaintainInstance(_FMds, _assrow("VALUE"), True, False, _ProcessedDate, _nextDateDT, _BasisWF.CreateUserId)
                    End If
                End If
            Next
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
