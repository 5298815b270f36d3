' Decides, for the element given by the workflow parameter, whether today's new devices should be
' mailed, and passes the decision on through the workflow's tag data. m_Param serves as the key
' for both the new-device query and the responsibles lookup. The tag data written here is read by
' later steps of the same workflow.
Imports TORTERIO.PM.Runtime.ClientInterface
Imports DOX.Framework.Core
Imports log4net
Imports Begehung.Core
Imports System.Collections.Specialized
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core.ModuleLayers.WI
Imports System.Workflow.ComponentModel

''' <summary>
''' Reads today's new devices for the event's element. Only if there are any, it sets "sendmail"
''' and writes the responsible PNRs into "verantwortlicher" as a ";"-separated list. Any
''' exception is logged and the activity closes.
''' </summary>
<Serializable()> _
Public Class TaeglichNeueGeraete
    Inherits System.Workflow.ComponentModel.Activity

    <NonSerialized()> _
    Friend Log As ILog
    <NonSerialized()> _
    Private m_ExecutionContext As ActivityExecutionContext
    <NonSerialized()> _
    Private m_Param As String
    <NonSerialized()> _
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' The context is kept in a field, but the field is NonSerialized and so is empty after the
        ' activity is restored.
        m_ExecutionContext = executionContext
        Dim configservice As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If Not configservice Is Nothing Then
            Dim ds As TORTERIODataSource = configservice.GetOrCreateDatasource("FM")
            Log = Log4net.LogManager.GetLogger(GetType(PrivatgeraetFromTicket))

            Try
                Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

                If Not wf Is Nothing Then
                    ' The event parameter is reloaded before m_Param is read from the workflow.
                    WorkflowHelper.ReloadEventParam(executionContext)
                    m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                    m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
                End If

                Dim tabNeueAbmeldungen As DataTable = DBLayerIGP.SelectTaeglichNeueGeraete(ds, m_Param)
                ' When no rows come back, the tag data is left unchanged, and "sendmail" and
                ' "verantwortlicher" keep their earlier values.
                If tabNeueAbmeldungen IsNot Nothing AndAlso tabNeueAbmeldungen.Rows.Count > 0 Then
                    m_TagData.Item("sendmail") = "true"

                    Dim zwischenTagData As String = ""
                    ' The responsible type is fixed to 10 here.
                    Dim tabResponsible As DataTable = DOX.Framework.Core.DataResponsibles.SelectElementResponsiblesTable(ds, m_Param, 10)
                    If tabResponsible.Rows.Count > 0 Then
                        For Each dRow As Object In tabResponsible.Rows
                            zwischenTagData &= dRow("PNR") & ";"
                        Next
                    End If

                    ' Empty PNRs leave doubled separators. For example, "A;;B;" collapses to
                    ' "A;B;", and the trim below then gives "A;B".
                    Do While zwischenTagData.Contains(";;")
                        zwischenTagData = zwischenTagData.Replace(";;", ";")
                    Loop

                    zwischenTagData = zwischenTagData.Trim(";"c, " "c)
                    m_TagData.Item("verantwortlicher") = zwischenTagData
                    Log.Info("Verantwortlicher: " & zwischenTagData)

                    Dim table As String = ""
                    'nun noch die Tabelle aufbauen
                    For Each dRow As DataRow In tabNeueAbmeldungen.Rows
                        ' Each new device becomes one text line, "elart, pers_name, Nummer: n".
                        table &= dRow("elart").ToString & ", " & dRow("pers_name").ToString & ", Nummer: " & dRow("Nummer").ToString & vbNewLine
                    Next
                    ' Strips trailing CR and LF characters left by the last line.
                    table = table.TrimEnd(vbCrLf.ToCharArray)
                End If

            Catch ex As Exception
                ' Only the message is logged with a class prefix, and the activity still closes
                ' normally.
                Log.Error("TaeglichNeueGeraete: " & ex.Message, ex)
            End Try

        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
