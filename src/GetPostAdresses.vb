' Workflow activity that looks up the e-mail addresses for the value in Dienststellen and stores
' them in DienstEmails. Both values are dependency properties, so workflow bindings can feed the
' input and read the output. Execute gets the DefaultConfigurationService from the execution
' context. It then takes the "FM" data source from that service and runs the lookup against it.
Imports System.Workflow.Activities
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel

<Serializable()> _
        Public Class GetPostAdresses
    Inherits System.Workflow.ComponentModel.Activity

#Region " Dependency Properties "

    Public Shared DienststellenProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Dienststellen", GetType(System.String), GetType(GetPostAdresses))
    Public Shared DienstEmailsProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("DienstEmails", GetType(System.String), GetType(GetPostAdresses))

#End Region

#Region " Properties "
    Public Property Dienststellen() As System.String
        Get
            Return CType(MyBase.GetValue(GetPostAdresses.DienststellenProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetPostAdresses.DienststellenProperty, value)
        End Set
    End Property

    Public Property DienstEmails() As System.String
        Get
            Return CType(MyBase.GetValue(GetPostAdresses.DienstEmailsProperty), System.String)
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(GetPostAdresses.DienstEmailsProperty, value)
        End Set
    End Property

#End Region
    ' Activity overrides ...
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' DirectCast of a missing service gives Nothing, so a host without this service skips the
        ' lookup and DienstEmails keeps its previous value.
        Dim defaultConfigurationService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If defaultConfigurationService IsNot Nothing Then

            Dim ds As XMLStructure.TORTERIODataSource = defaultConfigurationService.GetOrCreateDatasource("FM")

            DienstEmails = TORTERIO.BLL.FMCommon.GetDienststelleEmailFromAbtId(ds, Dienststellen)

        End If

        ' The activity finishes at once and closes in every case, whether or not the lookup ran.
        Return Workflow.ComponentModel.ActivityExecutionStatus.Closed

    End Function


End Class
