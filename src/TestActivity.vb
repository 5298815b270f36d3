' Test activity that loads the event parameter and tag data from the running workflow when one is
' found. It then waits five seconds, logs the time and event id, waits five more seconds, logs
' again and closes.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure
Imports log4net
Imports System.Threading
Imports TORTERIO.PMRuntime.ClientInterface
Imports RKVView.BLL
Imports RKVView.Common
Imports TORTERIO.BLL

<Serializable()>
Public Class TestActivity
  Inherits Activity

  ''' <summary>
  ''' Marked NonSerialized, so these values are not kept when the activity is serialized and are
  ''' filled anew by Execute.
  ''' </summary>
  <NonSerialized>
  Private m_Param As TORTERIO.BLL.Auftrag

  <NonSerialized>
  Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing

  Protected Overloads Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
    Dim workflowInstance As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
    If Not workflowInstance Is Nothing Then
      WorkflowHelper.ReloadEventParam(executionContext)
      m_Param = WorkflowHelper.GetParamFromWorkflow(workflowInstance)
      m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflowInstance)
    End If

    Threading.Thread.Sleep(5000)
    ' Logs under the SendMail logger's name, so these lines appear in that logger's output.
    Dim logger = LogManager.GetLogger(GetType(SendMail))
    logger.Warn(DateTime.Now.ToString() & ": " & workflowInstance.EventId)
    Threading.Thread.Sleep(5000)
    logger.Warn(DateTime.Now.ToString() & ": " & workflowInstance.EventId)

    Return ActivityExecutionStatus.Closed
  End Function

End Class
