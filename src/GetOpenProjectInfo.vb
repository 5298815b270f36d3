''' <summary>
''' Ermittelt die Information vom Bearbeiter
''' </summary>
<Serializable()> _
Public Class GetOpenProjectInfo
    Inherits System.Workflow.ComponentModel.Activity

#Region "Parameter"
    ''' <summary>
    ''' Workflow-bound input; Execute converts it with CInt, so it must hold integer text.
    ''' </summary>
    Public Shared IDProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ID", GetType(System.String), GetType(GetOpenProjectInfo))
    Public Property ID() As String
        Get
            Return CType(MyBase.GetValue(GetOpenProjectInfo.IDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(GetOpenProjectInfo.IDProperty, value)
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Output filled by Execute with the project's editor; the ReadOnly attribute only stops
    ''' editing in the designer property grid.
    ''' </summary>
    Public Shared BearbeiterProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Bearbeiter", GetType(System.String), GetType(GetOpenProjectInfo))
    <System.ComponentModel.ReadOnly(True)>
    Public Property Bearbeiter() As String
        Get
            Return CType(MyBase.GetValue(GetOpenProjectInfo.BearbeiterProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(GetOpenProjectInfo.BearbeiterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Without the configuration service Bearbeiter keeps its previous value; either way the
    ''' activity returns Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim config As DefaultConfigurationService
        config = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not config Is Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = config.GetOrCreateDatasource("FM")

            Bearbeiter = BLL.FMProjektLayer.SelectOpenProjectBearbeiter(ds, CInt(ID))
        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed
    End Function
End Class
