' Interprets an email answer to a workflow event and acts on it according to the Bereich and
' SubBereich of the event row that the answer refers to. Execute loads the parameter and the tag
' data from the current workflow. It continues only when EventAlreadyExists returns False, then
' looks up the event row. A maintenance event answered "ja" closes its maintenance instance. A
' ticket event is either deleted or has order fields written into the tag data, with createauftrag
' set to "True".
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports log4net
Imports TORTERIO.PM.Interface
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class CheckEmailAnswer
    Inherits Activity

    ''' <summary>
    ''' Not serialized; Execute fills this and the tag data again from the workflow on each run.
    ''' </summary>
    <NonSerialized()> Private m_Param As TORTERIO.BLL.EmailAnswer
    <NonSerialized()> Private m_TagData As Collections.Specialized.NameValueCollection = Nothing
    <NonSerialized()> Friend Log As ILog

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(Of DefaultConfigurationService)()
        If configService IsNot Nothing Then
            'Get DataSource
            Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            ' The logger is keyed to the Wartung type, not to this class.
            Log = LogManager.GetLogger(GetType(PM.TelvinorWorkflows.Wartung))
            'Get Workflow
            Dim basicWorkflow As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            If basicWorkflow IsNot Nothing Then
                'Get cloned WI and TagData from Workflow
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(basicWorkflow)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(basicWorkflow)
            End If

            ' Set before any branch, so every path that does not create an order leaves
            ' createauftrag as "False" and overwrites any earlier value.
            m_TagData("createauftrag") = "False"
            If Not TORTERIO.PM.Runtime.ClientInterface.PMClient.EventAlreadyExists(ds, basicWorkflow.EventId, basicWorkflow.Bereich, basicWorkflow.SubBereich, basicWorkflow.EventSenderId) Then
                ' The row is looked up by the parameter's EventUID, not by the workflow's EventId
                ' used in the check above.
                Dim myEvent As DataRow = TORTERIO.PM.Runtime.ClientInterface.PMClient.GetEventRow(ds, m_Param.EventUID)
                If myEvent IsNot Nothing Then
                    ' For example, Bereich "WI" and SubBereich "Maintain_MAN1" give
                    ' "WI_Maintain_MAN1", which matches the first Like pattern because "*" matches
                    ' any suffix.
                    Dim eventname = myEvent("Bereich") & "_" & myEvent("SubBereich")
                    Log.Debug("Eventname: " & eventname)

                    If eventname Like "WI_Maintain_MAN*" Then
                        ' Lower-casing and trimming make " Ja " match as well; any other answer
                        ' leaves the instance open.
                        If m_Param.Answer.ToLower.Trim() = "ja" Then
                            DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.CloseMaintainInstance(ds, CInt(myEvent("EventSenderId")), True, False, Nothing, Nothing, -1)
                        End If

                    ElseIf eventname Like "Ticketing_Ticket*" Then
                        Log.Debug("Answer: " & m_Param.Answer)
                        ' The answer is searched without regard to case for marked checkbox lines.
                        ' If both are marked, deleting the ticket wins over creating an order.
                        If m_Param.Answer.ToLower.Contains("[x] Ticket ist ungültig".ToLower) Then
                            Call BLL.FMTicketLayer.DeleteTicket(ds, CInt(myEvent("EventSenderId")))

                        ElseIf m_Param.Answer.ToLower.Contains("[x] Auftrag erstellen".ToLower) Then
                            m_TagData("createauftrag") = "True"
                            ' Reparatur is tested first, so 31 wins when both are marked; when
                            ' neither is marked, kategorie keeps whatever value the tag data
                            ' already held.
                            If m_Param.Answer.ToLower.Contains("[x] Reparatur".ToLower) Then
                                m_TagData("kategorie") = CStr(31)
                            ElseIf m_Param.Answer.ToLower.Contains("[x] Betriebszustandskontrolle".ToLower) Then
                                m_TagData("kategorie") = CStr(32)
                            End If
                            m_TagData("beginndatum") = BLL.FMCommon.ToX14DateNulled(Now)
                            m_TagData("kurztitel") = "Auftragsticket " & myEvent("EventSenderId")
                            ' The ticket's "Ticket" column is parsed as XML, and any element
                            ' missing from it becomes an empty string below.
                            Dim tData = XElement.Parse(BLL.FMTicketLayer.GetTicketByID(ds, CInt(myEvent("EventSenderId")))("Ticket").ToString)
                            m_TagData("bemerkung") = If(tData.Element("beschr") IsNot Nothing, tData.Element("beschr").Value, String.Empty)
                            Dim standort = If(tData.Element("raum") IsNot Nothing, tData.Element("raum").Value, String.Empty)
                            Dim obj = If(tData.Element("ObjID") IsNot Nothing, tData.Element("ObjID").Value, String.Empty)
                            Dim liegID = If(tData.Element("LiegID") IsNot Nothing, tData.Element("LiegID").Value, String.Empty)

                            ' Falls back from raum to ObjID to LiegID. With raum empty and ObjID
                            ' "17", standort becomes "17".
                            m_TagData("standort") = If(standort <> String.Empty, standort, If(obj <> String.Empty, obj, If(liegID <> String.Empty, liegID, String.Empty)))
                            m_TagData("ticketid") = myEvent("EventSenderId")

                            Log.Debug("createauftrag: " & m_TagData("createauftrag"))
                            Log.Debug("kategorie: " & m_TagData("kategorie"))
                            Log.Debug("beginndatum: " & m_TagData("beginndatum"))
                            Log.Debug("kurztitel: " & m_TagData("kurztitel"))
                            Log.Debug("bemerkung: " & m_TagData("bemerkung"))
                            Log.Debug("standort: " & m_TagData("standort"))
                        End If
                    End If

                End If
            End If

        End If

        ' Returns Closed whether or not any action was taken.
        Return ActivityExecutionStatus.Closed

    End Function

End Class
