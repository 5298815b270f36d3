' Workflow activity that creates the ZalsaVex Bestellschein report for the Auftrag assigned to the
' workflow's event sender and attaches it as a document. Execute resolves the FM data source and
' the sender id, then hands both to the shared CreateBestellscheinReports, which can also be
' called directly.
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core.ModuleLayers.GNR
Imports System.Workflow.ComponentModel
Imports TORTERIO.BLL

<Serializable()> Public Class CreateBestellscheinBericht
    Inherits Activity

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) _
        As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim ConfigService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        ' Without the configuration service or the workflow nothing is created, but the activity
        ' still closes normally.
        If ConfigService IsNot Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = ConfigService.GetOrCreateDatasource("FM")
            Dim basewf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If basewf IsNot Nothing Then
                CreateBestellscheinReports(ds, CInt(basewf.EventSenderId))
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Public Shared Sub CreateBestellscheinReports(ds As XMLStructure.TORTERIODataSource, maintainId As Integer)
        ' The ReportsPath app setting wins; otherwise reports are looked up in a Reports subfolder
        ' of the application directory.
        Dim reportPath As String = WorkflowHelper.GetAppSetting("ReportsPath", System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Reports\"))
        Dim AuftragID As Integer? = FMAuftragsverwaltung.GetAssignedAuftragID(ds, "MTID", maintainId.ToString)
        If AuftragID.HasValue Then
            Dim dr As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, AuftragID.Value)
            Dim sAuftragsnummer As String = dr("NummerIntern").ToString
            ' The Auftrag row is read by ID, and its internal number is then used to look an ID up
            ' again; both IDs go to the report call, and an empty number skips the report.
            If sAuftragsnummer <> String.Empty Then
                Dim Auftrag_ID As Integer = FMAuftragsverwaltung.GetAuftragIDFromAuftragsnummer(ds, sAuftragsnummer)
                FMAuftragsverwaltung.CreateReportBestellscheinZalsaVexAndAppendAsDocument(ds, reportPath, Auftrag_ID, AuftragID.Value, CInt(dr("CRUID")))
            End If
        End If
    End Sub

End Class
