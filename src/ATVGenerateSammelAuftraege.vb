' Workflow activity that hands the generation of collective orders to the stored procedure
' spATVGenerateSammelauftraege, passing the configured area and start date. It does nothing when
' no configuration service is available. Exceptions from the call are not caught and reach the
' workflow runtime.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.Data.Common

<Serializable()> _
  Public Class ATVGenerateSammelAuftraege
  Inherits Activity
  ' Implement constructor
  Public Sub New()
  End Sub

  Public Property Bereich As Integer
    Get
      Return CInt(CStr(GetValue(BereichProperty)))
    End Get
    Set(ByVal value As Integer)
      SetValue(BereichProperty, value)
    End Set
  End Property
  Public Shared BereichProperty As DependencyProperty = _
      DependencyProperty.Register("Bereich", GetType(System.Int32), _
      GetType(ATVGenerateSammelAuftraege), New PropertyMetadata(2))

  Public Property Datum As String
    Get
      Return GetValue(DatumProperty)
    End Get
    Set(ByVal value As String)
      SetValue(DatumProperty, value)
    End Set
  End Property
  Public Shared DatumProperty As DependencyProperty = _
      DependencyProperty.Register("Datum", GetType(System.String), GetType(ATVGenerateSammelAuftraege), New PropertyMetadata(""))

  ' Override execute method
  Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
    Dim ds As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
    If Not ds Is Nothing Then
      Dim fmds As TORTERIODataSource = ds.GetOrCreateDatasource("FM")
      ' The command timeout is raised to 300 seconds before the procedure call.
      fmds.TimeOut = 300  ' define 5 minutes command timeout
      Dim activity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

      Dim param As DbParameter() = New DbParameter() _
        {fmds.GetNewParameter("@Auftragsbereich", Bereich), _
          fmds.GetNewParameter("@startdatex14", Datum)}

      fmds.ExcecuteProcedure("[dbo].[spATVGenerateSammelauftraege]", param)
    End If



    Return ActivityExecutionStatus.Closed
  End Function
End Class
