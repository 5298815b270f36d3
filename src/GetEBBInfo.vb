' Fills the workflow's tag data with energy-accounting details for a reminder message. Execute
' reloads the event parameters, takes the parameter object and tag collection from the workflow,
' and looks up the EBB record by the parameter's EBBID. It then writes the PNR, the designation, a
' fixed area text and a message chosen by the parameter's level.
Imports System.Workflow.ComponentModel

''' <summary>
''' Ermittelt die Information zur Energiebuchhaltung
''' </summary>
<Serializable()> _
Public Class GetEBBInfo
    Inherits System.Workflow.ComponentModel.Activity

    <System.NonSerialized()>
    Private m_Param As BLL.EMExtEParam

    <System.NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim config As DefaultConfigurationService
        config = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)


        If Not config Is Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = config.GetOrCreateDatasource("FM")

            Dim wf As IBaseWorkflowActivity

            wf = WorkflowHelper.GetWorkflowFromContext(executionContext)

            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                Me.m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                Me.m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)

            End If
            ' Without a workflow or parameter the activity closes with nothing written; m_TagData
            ' is only taken from the workflow in that same branch.
            If Me.m_Param Is Nothing Then
                Return ActivityExecutionStatus.Closed
            End If
            Dim row As DataRow = BLL.FMEnergieExterne.SelectEBB(ds, Me.m_Param.EBBID)
            If Not row Is Nothing Then

                ' Joins pnr1 and pnr2 with ";" and trims separators at the ends, so "A" and ""
                ' give "A", and two empty values give "".
                Dim PNR As String = If(row("pnr1").ToString() <> String.Empty, row("pnr1"), "") & ";" & If(row("pnr2").ToString() <> String.Empty, row("pnr2"), "")
                PNR = PNR.Trim(";"c)

                Me.m_TagData("PNR") = PNR
                Me.m_TagData("Bezeichnung") = row("BEZEICHNUNG")
                Me.m_TagData("Bereich") = "Energiebuchhaltung Datenbekanntgabe"
                ' Levels 1 to 3 escalate the wording; any other level leaves Beschr untouched.
                Select Case Me.m_Param.Level
                    Case 1
                        Me.m_TagData("Beschr") = "HINWEIS - Wir dürfen Sie auf die fällige Erfassung samt Quittierung im FM-System aufmerksam machen"
                    Case 2
                        Me.m_TagData("Beschr") = "ERINNERUNG - Wir dürfen Sie auf die überfällige Erfassung samt Quittierung im FM-System aufmerksam machen"
                    Case 3
                        Me.m_TagData("Beschr") = "Um sofortige Erfassung und Quittierung im FM-System wird ersucht!"
                End Select
            End If

        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
