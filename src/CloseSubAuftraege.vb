' Carries a closed status between a collective order (IsSammelAuftrag) and its sub-orders. If the
' order in the parameter is a collective order in a closed state, every sub-order gets its status.
' If it is a closed sub-order of a collective parent, the parent gets the same status once all its
' sub-orders are closed. Any exception is logged and swallowed, so Closed is always returned.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports log4net
Imports TORTERIO.PM.Interface
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

<Serializable()> _
Public Class CloseSubAuftraege
    Inherits Activity

    <NonSerialized()> Friend Log As ILog
    <NonSerialized()> Private m_Param As TORTERIO.BLL.Auftrag
    <NonSerialized()> Private m_TagData As Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' The logger is obtained before the Try so that the Catch block can use it.
        Log = LogManager.GetLogger(GetType(CloseSubAuftraege))
        Try
            Dim configService As DefaultConfigurationService = executionContext.GetService(Of DefaultConfigurationService)()
            If configService IsNot Nothing Then
                'Get DataSource
                Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")

                'Get Workflow
                Dim basicWorkflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

                If basicWorkflow IsNot Nothing Then
                    'Get cloned WI and TagData from Workflow
                    WorkflowHelper.ReloadEventParam(executionContext)
                    m_Param = WorkflowHelper.GetParamFromWorkflow(basicWorkflow)
                    m_TagData = WorkflowHelper.GetTagDataFromWorkflow(basicWorkflow)
                End If

                Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, m_Param.ID)
                If auftrag IsNot Nothing Then
                    Dim statusID As Object = auftrag("StatusNum")
                    If CBool(auftrag("IsSammelAuftrag")) AndAlso FMAuftragsverwaltung.IsClosedState(ds, statusID) Then
                        ' Sub-orders are fetched by this order's ID and filtered by its Bereich.
                        Dim subs As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, m_Param.ID, False, String.Empty, String.Empty, False, auftrag("Bereich"))
                        For Each sub_item As DataRow In subs.Rows
                            ' The status is copied to every sub-order, including ones already
                            ' closed in another state, and each is saved with the collective
                            ' order's CHUID.
                            sub_item("StatusNum") = statusID
                            FMAuftragsverwaltung.SaveAuftrag(ds, sub_item, auftrag("CHUID"))
                        Next
                    Else
                        ' Only a closed order that has a ParentID can close its parent.
                        If FMAuftragsverwaltung.IsClosedState(ds, statusID) AndAlso (Not IsDBNull(auftrag("ParentID"))) Then
                            Dim parent As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, auftrag("ParentID"))
                            If parent IsNot Nothing AndAlso CBool(parent("IsSammelAuftrag")) Then
                                Dim subs As DataTable = FMAuftragsverwaltung.GetAuftraege(ds, parent("ID"), False, String.Empty, String.Empty, False, parent("Bereich"))
                                Dim allClosed As Boolean = True
                                ' The loop stops at the first sub-order that is not closed. For
                                ' example, with three sub-orders of which one is still open, the
                                ' parent is left unchanged.
                                For Each subItem As DataRow In subs.Rows
                                    If Not FMAuftragsverwaltung.IsClosedState(ds, subItem("StatusNum")) Then
                                        allClosed = False
                                        Exit For
                                    End If
                                Next
                                If allClosed Then
                                    ' The parent takes this order's status and is saved with this
                                    ' order's CHUID.
                                    parent("StatusNum") = statusID
                                    FMAuftragsverwaltung.SaveAuftrag(ds, parent.Row, auftrag("CHUID"))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Log.Error(ex.ToString, ex)
        End Try

        Return ActivityExecutionStatus.Closed

    End Function

End Class
