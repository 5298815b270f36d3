' Changes the Auftrag record assigned to the workflow's maintenance parameter to the configured
' Status, but only while that record is still open. Execute reloads and reads the workflow's
' parameter, looks up the assigned record in the "FM" data source, checks its current StatusNum
' against the closed and technically closed states, and saves the new status under the workflow's
' CreateUserId. When the event's second sender id is "ungültig", a fixed automatic-closure remark
' is added to the status remark before saving. The activity reports itself closed whether or not
' anything was written.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.Collections.Specialized

<Serializable()> Public Class SetAuftragStatus
   Inherits Activity

   Public Shared StatusProperty As DependencyProperty = DependencyProperty.Register("Status", GetType(String), GetType(SetAuftragStatus))
   Public Property Status() As String
      Get
         Return CType(GetValue(StatusProperty), String)
      End Get
      Set(ByVal value As String)
         SetValue(StatusProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' Both fields are filled afresh on each Execute from the workflow and are left out when the
   ''' activity is serialized.
   ''' </summary>
   <NonSerialized()> Private m_Param As BLL.WIMaintain ' Par
   <NonSerialized()> Private m_TagData As Collections.Specialized.NameValueCollection = Nothing

   Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

      Dim ci = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
      If ci IsNot Nothing Then
         Dim ds = ci.GetOrCreateDatasource("FM")
         Dim workflow = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
         If workflow IsNot Nothing Then
            WorkflowHelper.ReloadEventParam(executionContext)   ' eingefügt 20130719
            m_Param = CType(WorkflowHelper.GetParamFromWorkflow(workflow), BLL.WIMaintain)
            m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
         End If

         ' Only the first assigned row is used. With several assigned records the rest are
         ' ignored, and with none nothing is changed.
         Dim dt = BLL.FMAuftragsverwaltung.GetAssignedAuftrag(ds, m_Param.ID)
         If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim drv_auftrag = BLL.FMAuftragsverwaltung.GetAuftragFromID(ds, CInt(dt.Rows(0)("AuftragID")))

            Dim isOpenState As Boolean

            ' isOpenState is true only when the record exists, its StatusNum differs from Status,
            ' and that status is neither closed nor technically closed. Setting the same status
            ' again therefore writes nothing.
            If drv_auftrag IsNot Nothing AndAlso drv_auftrag.Item("StatusNum") <> Status Then
               If Not BLL.FMAuftragsverwaltung.IsClosedState(ds, drv_auftrag.Item("StatusNum")) Then
                  isOpenState = Not BLL.FMAuftragsverwaltung.IsTechnicallyClosedState(ds, CInt(drv_auftrag.Item("StatusNum")))
               Else
                  isOpenState = False
               End If
            Else
               isOpenState = False
            End If

            If isOpenState Then

               '' moved here wegen Wechselmelder Nachricht
               If workflow.EventSenderId2 <> String.Empty Then
                  ' ToLower makes the match case-insensitive. An existing remark is kept and the
                  ' text is appended after "; ", so "checked" becomes "checked; autom.
                  ' abgeschlossen - …". An empty remark is replaced by the text alone.
                  If workflow.EventSenderId2.ToLower = "ungültig" Then
                     Dim autoRemark As String = drv_auftrag("StatusBem").ToString
                     If autoRemark <> String.Empty Then
                        autoRemark = autoRemark + "; autom. abgeschlossen - Gültigkeitsbereich der Verpflichtung abgelaufen"
                     Else
                        autoRemark = "autom. abgeschlossen - Gültigkeitsbereich der Verpflichtung abgelaufen"
                     End If
                     drv_auftrag("StatusBem") = autoRemark
                  End If
               End If

               drv_auftrag("StatusNum") = Status
               BLL.FMAuftragsverwaltung.SaveAuftrag(ds, drv_auftrag.Row, workflow.CreateUserId)
            End If
         End If

      End If

      Return ActivityExecutionStatus.Closed
   End Function

End Class
