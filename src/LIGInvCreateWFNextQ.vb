' Creates the submission event for the quarter after the given one, running as a workflow
' activity. Year, Quartal and RkvId are designer-visible string dependency properties. Execute
' converts Year and Quartal implicitly to numbers and computes the next quarter. Against the "FM"
' data source, it then creates an ImmoReports/Submission event for that RkvId, unless such an
' event already exists or the inventory submission for that quarter is closed.
Imports System
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime

Imports System.Data
Imports System.Diagnostics
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Common
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMBauDoku
Imports TORTERIO.BLL.FMPerson
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.BLL.FMAuftragsverwaltung
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.FMWebPlan
Imports System.ComponentModel
Imports System.ComponentModel.Design

<Serializable()> _
Public Class LIGInvCreateWFNextQ
    Inherits Activity

#Region "Parameter Year"

    ''' <summary>
    ''' Held as a string. Execute relies on implicit numeric conversion, so a non-numeric value
    ''' throws InvalidCastException.
    ''' </summary>
    Public Shared YearProperty As DependencyProperty = _
        DependencyProperty.Register("Year", GetType(System.String), GetType(LIGInvCreateWFNextQ))

    ''' Eingabejahr
    <Category("Immobilienberichte"), DisplayName("Eingabejahr"), _
     Description("Eingabejahr"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Year() As String
        Get
            ' GetValue returns Object, which is converted implicitly to String.
            Return MyBase.GetValue(LIGInvCreateWFNextQ.YearProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LIGInvCreateWFNextQ.YearProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter Quartal"

    ''' <summary>
    ''' Only the value 4 is treated specially, so any other value, including one outside 1 to 4, is
    ''' simply incremented.
    ''' </summary>
    Public Shared QuartalProperty As DependencyProperty = _
        DependencyProperty.Register("Quartal", GetType(System.String), GetType(LIGInvCreateWFNextQ))

    ''' Eingabequartal
    <Category("Immobilienberichte"), DisplayName("Eingabequartal"), _
     Description("Eingabequartal"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Quartal() As String
        Get
            Return MyBase.GetValue(LIGInvCreateWFNextQ.QuartalProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LIGInvCreateWFNextQ.QuartalProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter RkvId"

    Public Shared RkvIdProperty As DependencyProperty = _
        DependencyProperty.Register("RkvId", GetType(System.String), GetType(LIGInvCreateWFNextQ))

    ''' RKV Id der Liegenschaft/Objekt
    <Category("Immobilienberichte"), DisplayName("RKV Id"), _
     Description("RKV Id der Liegenschaft/Objekt"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property RkvId() As String
        Get
            Return MyBase.GetValue(LIGInvCreateWFNextQ.RkvIdProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LIGInvCreateWFNextQ.RkvIdProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Execute the activity
    ''' </summary>
    ''' <param name="executionContext">The executionContext.</param>
    ''' <returns>Activity ExecutionStatus.Closed.</returns>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' get configuration service
        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If (Not configService Is Nothing) Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            Dim nextYear As Integer
            Dim nextQuartal As Integer
            ' Quarter 4 rolls over into quarter 1 of the next year. Example: Year "2023" with
            ' Quartal "4" gives 2024 and 1, while Quartal "2" gives 2023 and 3.
            If Quartal = 4 Then
                nextYear = Year + 1
                nextQuartal = 1
            Else
                nextYear = Year
                nextQuartal = Quartal + 1
            End If

            ' AndAlso stops at the first failing check, so InventSubClosed is queried only when no
            ' ImmoReports event exists yet for that object and quarter. The existence check keeps
            ' repeated runs from creating a second event for the same quarter.
            If Not ImmoReportsEventExistsForSubmission(ds, RkvId, nextYear, nextQuartal) AndAlso Not InventSubClosed(ds, RkvId, nextYear, nextQuartal) Then
                Dim eventParam As LIGInvEingabe = New LIGInvEingabe(RkvId, nextYear, nextQuartal)
                ' The event is raised for the RkvId, with an LIGInvEingabe holding the next year
                ' and quarter as its parameter.
                CreateEvent(ds, "ImmoReports", "Submission", RkvId, eventParam, 0)
            End If

        End If
        Return ActivityExecutionStatus.Closed
    End Function

End Class
