Imports System
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime

Imports System.Data
Imports System.Diagnostics
Imports TORTERIO.XMLStructure
Imports TORTERIO.PM.Runtime.ClientInterface.PMClient
Imports TORTERIO.BLL.Common
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.BLL.FMBauDoku
Imports TORTERIO.BLL.FMPerson
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.BLL.FMAuftragsverwaltung
Imports TORTERIO.BLL.FMBegehung
Imports TORTERIO.BLL.FMWebPlan
Imports System.ComponentModel.Design
Imports System.ComponentModel

''' <summary>
''' Workflow activity that reads the submission state of an object for one year and quarter and
''' fills the responsible person's and office's details as output properties for later steps.
''' </summary>
<Serializable()> _
Public Class LIGInvSubmissionClosed
    Inherits Activity

#Region "Parameter SubmissionClosed"

    ''' <summary>
    ''' Registers the workflow dependency property that backs SubmissionClosed under the name
    ''' "SubmissionClosed", owned by this activity type. The value lives in the activity instance's
    ''' property store rather than in a field, so other activities in the workflow designer can bind
    ''' to it. The registered name must match the CLR property name for binding and serialization to
    ''' line up.
    ''' </summary>
    Public Shared SubmissionClosedProperty As DependencyProperty = _
        DependencyProperty.Register("SubmissionClosed", GetType(Boolean), GetType(LIGInvSubmissionClosed))

    ''' <summary>
    ''' Gibt zurück ob die Eingaben abgeschlossen sind
    ''' </summary>
    <Category("Immobilienberichte"), DisplayName("Abgeschlossen"), _
     Description("Gibt zurück ob die Eingaben abgeschlossen sind."), _
     [ReadOnly](True), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property SubmissionClosed() As Boolean
        Get
            ' GetValue returns Object, and the conversion to Boolean happens implicitly at run
            ' time, which compiles only because Option Strict is off.
            Return MyBase.GetValue(SubmissionClosedProperty)
        End Get
        Set(ByVal value As Boolean)
            ' Execute assigns this property directly; the ReadOnly(True) attribute only affects
            ' the designer's property grid and does not stop code from setting it.
            MyBase.SetValue(SubmissionClosedProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter Year"

    ''' <summary>
    ''' Year is kept as text and passed unparsed to both year-dependent lookups in Execute, so its
    ''' accepted format is whatever those lookups expect; nothing here validates it.
    ''' </summary>
    Public Shared YearProperty As DependencyProperty = _
        DependencyProperty.Register("Year", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' Eingabejahr
    <Category("Immobilienberichte"), DisplayName("Eingabejahr"), _
     Description("Eingabejahr"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Year() As String
        Get
            ' For this String property a value that was never assigned or bound reads back as
            ' Nothing, and that Nothing is what reaches the lookups.
            Return MyBase.GetValue(YearProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(YearProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter Quartal"

    ''' <summary>
    ''' Quartal is, like Year, an input string with no range or format check in this class; it is
    ''' passed unchanged alongside Year and RkvId.
    ''' </summary>
    Public Shared QuartalProperty As DependencyProperty = _
        DependencyProperty.Register("Quartal", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' Eingabequartal
    <Category("Immobilienberichte"), DisplayName("Eingabequartal"), _
     Description("Eingabequartal"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Quartal() As String
        Get
            Return MyBase.GetValue(QuartalProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(QuartalProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter RkvId"

    ''' <summary>
    ''' RkvId identifies the object for both the submission-state lookup and the commissioned-person
    ''' lookup, so it has to be set or bound before Execute runs.
    ''' </summary>
    Public Shared RkvIdProperty As DependencyProperty = _
        DependencyProperty.Register("RkvId", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' RKV Id der Liegenschaft/Objekt
    <Category("Immobilienberichte"), DisplayName("RKV Id"), _
     Description("RKV Id der Liegenschaft/Objekt"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property RkvId() As String
        Get
            Return MyBase.GetValue(RkvIdProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(RkvIdProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter BeaufIdent"

    ''' <summary>
    ''' BeaufIdent and the properties after it are outputs that Execute fills; other activities read
    ''' them through bindings once this activity has closed.
    ''' </summary>
    Public Shared BeaufIdentProperty As DependencyProperty = _
        DependencyProperty.Register("BeaufIdent", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' Name des Beauftragten
    <Category("Immobilienberichte"), DisplayName("Beauftragter Name"), _
     Description("Name des Beauftragten"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property BeaufIdent() As String
        Get
            Return MyBase.GetValue(BeaufIdentProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BeaufIdentProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter BeaufPNR"

    ''' <summary>
    ''' Execute assigns BeaufPNR first, and the following lookups read it back through this
    ''' property's getter, so the value they receive is the one just stored here.
    ''' </summary>
    Public Shared BeaufPNRProperty As DependencyProperty = _
        DependencyProperty.Register("BeaufPNR", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' PNR des Beauftragten
    <Category("Immobilienberichte"), DisplayName("Beauftragter PNR"), _
     Description("PNR des Beauftragten"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property BeaufPNR() As String
        Get
            Return MyBase.GetValue(BeaufPNRProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BeaufPNRProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter BeaufEmail"

    Public Shared BeaufEmailProperty As DependencyProperty = _
        DependencyProperty.Register("BeaufEmail", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' E-Mail des Beauftragten
    <Category("Immobilienberichte"), DisplayName("Beauftragter Email"), _
     Description("E-Mail des Beauftragten"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property BeaufEmail() As String
        Get
            Return MyBase.GetValue(BeaufEmailProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BeaufEmailProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter DienststelleName"

    ''' <summary>
    ''' DienststelleName, DienststelleLongName and DienststelleEmail all come from the same
    ''' department id. They therefore describe one office, namely the office of the person in
    ''' BeaufPNR.
    ''' </summary>
    Public Shared DienststelleNameProperty As DependencyProperty = _
        DependencyProperty.Register("DienststelleName", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' Name der Dienststelle
    <Category("Immobilienberichte"), DisplayName("Dienststelle"), _
     Description("Name der Dienststelle"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property DienststelleName() As String
        Get
            Return MyBase.GetValue(DienststelleNameProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(DienststelleNameProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter DienststelleLongName"

    Public Shared DienststelleLongNameProperty As DependencyProperty = _
        DependencyProperty.Register("DienststelleLongName", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' Langer Name der Dienststelle
    <Category("Abfallmanagement"), DisplayName("Dienststelle Lang"), _
     Description("Langer Name der Dienststelle"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property DienststelleLongName() As String
        Get
            Return MyBase.GetValue(DienststelleLongNameProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(DienststelleLongNameProperty, value)
        End Set
    End Property

#End Region

#Region "Parameter DienststelleEmail"

    Public Shared DienststelleEmailProperty As DependencyProperty = _
        DependencyProperty.Register("DienststelleEmail", GetType(System.String), GetType(LIGInvSubmissionClosed))

    ''' E-Mail der Dienststelle
    <Category("Immobilienberichte"), DisplayName("Dienststelle Email"), _
     Description("E-Mail der Dienststelle"), Browsable(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property DienststelleEmail() As String
        Get
            Return MyBase.GetValue(DienststelleEmailProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(DienststelleEmailProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Registered as String so a later step can bind a text form of the closed flag. The getter
    ''' computes that text from SubmissionClosed; for example, True becomes "True" and then "true".
    ''' </summary>
    Public Shared SubmissionClosedStringProperty As DependencyProperty = _
    DependencyProperty.Register("SubmissionClosedString", GetType(String), GetType(LIGInvSubmissionClosed))

    ''' <summary>
    ''' SubmissionClosedString
    ''' </summary>
    <CategoryAttribute("SubmissionClosedString Category"), _
     Description("SubmissionClosedString"), _
     BrowsableAttribute(True), _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)> _
    Public Property SubmissionClosedString() As String
        Get
            ' Reads the Boolean SubmissionClosed value and renders it as lowercase "true" or
            ' "false".
            Return CBool(MyBase.GetValue(SubmissionClosedProperty)).ToString().ToLower()
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(SubmissionClosedStringProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Execute the activity
    ''' </summary>
    ''' <param name="executionContext">The executionContext.</param>
    ''' <returns>Activity ExecutionStatus.Closed.</returns>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' get configuration service
        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        ' GetService returns Nothing when the runtime has no DefaultConfigurationService
        ' registered, and DirectCast passes Nothing through without throwing, so this test is the
        ' only guard before the data source is used.
        If (Not configService Is Nothing) Then
            ' One data source, obtained under the configuration name "FM", is reused by every
            ' lookup in this block.
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            'Liegenschaftsdaten holen
            SubmissionClosed = InventSubClosed(ds, RkvId, Year, Quartal)
            ' The commissioned person's personal number for this object and quarter; the ident,
            ' email and department lookups below all depend on it, so it must be resolved first.
            BeaufPNR = GetLIGInvBeauftragter(ds, RkvId, Year, Quartal)
            ' The ident depends only on the personal number, so it is looked up by BeaufPNR and
            ' not by RkvId, Year or Quartal.
            BeaufIdent = GetIdentFromPNR(ds, BeaufPNR)
            Dim emailMessage As String = ""
            ' emailMessage is passed to receive a message from the lookup.
            BeaufEmail = GetEmailFromPNR(ds, BeaufPNR, False, emailMessage)
            ' The department id is the key for the three office lookups below.
            Dim AbtId As String = GetAbtIdFromPNR(ds, BeaufPNR)
            DienststelleName = GetDienststelleNameFromAbtId(ds, AbtId)
            DienststelleLongName = GetDienststelleLongNameFromAbtId(ds, AbtId)
            ' If any lookup in this block throws, the exception leaves Execute and the activity
            ' does not return Closed. Outputs assigned before the failing call keep their new
            ' values, and the later ones keep their old values. Otherwise the activity finishes
            ' all its work in this single call and never waits.
            DienststelleEmail = GetDienststelleEmailFromAbtId(ds, AbtId)

        End If
        ' Without the configuration service every output property keeps its prior value.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
