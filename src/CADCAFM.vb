' A workflow activity that fills the workflow's shared tag collection with values describing the
' order passed as the workflow parameter. It reloads the event parameter, reads the order and the
' tag collection from the workflow, then loads the order and its parent order. With a parent
' present, subject and text come from the parent, and the order's own title, executor and
' requester are added. Otherwise subject, text and requester come from the order itself. It only
' writes into the collection and saves nothing.
Imports System.Workflow.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports TORTERIO.FM.BLL
Imports System.Data.SqlClient
Imports System.ComponentModel.Design

<Serializable()> _
Public Class CADCAFM
    Inherits Activity
    <NonSerialized()> _
    Friend Log As ILog
    ''' <summary>
    ''' Not serialized; both fields are set from the workflow on each Execute.
    ''' </summary>
    <NonSerialized()> _
    Dim m_Param As Auftrag
    <NonSerialized()> _
    Dim m_TagData As Collections.Specialized.NameValueCollection = Nothing


    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfg As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not cfg Is Nothing Then
            Dim ds As TORTERIODataSource = cfg.GetOrCreateDatasource("FM")
            Log = LogManager.GetLogger(GetType(AuftragFromCADCAFM))
            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = CType(WorkflowHelper.GetParamFromWorkflow(CType(wf, Activity)), Auftrag)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(CType(wf, Activity))
            End If
            ' Without a parameter the activity ends without touching the tag data.
            If m_Param Is Nothing Then Return ActivityExecutionStatus.Closed
            Dim AT As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, m_Param.ID)
            If Not AT Is Nothing Then
                ' ParentID is converted with CInt; if no parent order is found, the else branch
                ' fills the keys from the order itself.
                Dim ATP As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, CInt(AT("ParentID")))
                If Not ATP Is Nothing Then
                    ' The stored Standort is converted to display text by the converter before it
                    ' is written.
                    m_TagData("standort") = CStr(New RaumIDToStandortConverter().Convert(AT("Standort"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture))
                    m_TagData("betreff") = CStr(ATP("Kurztitel"))
                    m_TagData("text") = CStr(ATP("Bemerkung"))
                    m_TagData("aufgabe") = m_Param.Kurztitel
                    m_TagData("ausfpnr") = AT("Ausfuehrende").ToString
                    m_TagData("aufgpnr") = m_Param.Auftraggeber
                Else
                    ' This branch leaves aufgabe and ausfpnr unset, so any earlier values in the
                    ' collection remain.
                    m_TagData("standort") = CStr(New RaumIDToStandortConverter().Convert(AT("Standort"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture))
                    m_TagData("betreff") = CStr(AT("Kurztitel"))
                    m_TagData("text") = CStr(AT("Bemerkung"))
                    m_TagData("aufgpnr") = m_Param.Auftraggeber
                End If
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
