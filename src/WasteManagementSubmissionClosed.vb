Imports System.Workflow.ComponentModel
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL

''' <summary>
'''		Die Aktivität beinhaltet die Antwort ob die Eingaben abgeschlossen sind.
''' </summary>
<Serializable()> _
Public Class WasteManagementSubmissionClosed
Inherits Activity

#Region "Properties"
#Region "Main Category"
	''' <summary>
	''' Output value that Execute overwrites on each run; [ReadOnly] only affects the property grid.
	''' Before the first run, or without a configuration service, it holds the Boolean default
	''' False.
	''' </summary>
	Public Shared SubmissionClosedProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("SubmissionClosed", GetType(Boolean), GetType(WasteManagementSubmissionClosed))
	''' <summary>
	''' Designer metadata only; the category groups these properties in the property grid.
	''' </summary>
	<Description("Gibt zurück ob die Eingaben abgeschlossen sind."), _
   Category("Abfallmanagement"), _
   DisplayName("Abgeschlossen"), _
   [ReadOnly](True), Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property SubmissionClosed() As Boolean
		Get
			' DirectCast unboxes the stored Object; the registered type Boolean means the stored
			' value is a Boolean.
			Return DirectCast(GetValue(SubmissionClosedProperty), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			SetValue(SubmissionClosedProperty, Value)
		End Set
	End Property


	''' <summary>
	''' Input entry year as text; Execute converts it with CInt, so it must hold an integer such as
	''' "2024", and other text makes CInt throw.
	''' </summary>
	Public Shared YearProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Year", GetType(System.String), GetType(WasteManagementSubmissionClosed))
	<Description("Eingabejahr"), _
   Category("Abfallmanagement"), _
   DisplayName("Eingabejahr"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property Year() As String
		Get
			Return DirectCast(GetValue(YearProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(YearProperty, Value)
		End Set
	End Property


	''' <summary>
	''' Input key of the property or object; every other value Execute fills is looked up from it,
	''' directly or through the responsible person's PNR.
	''' </summary>
	Public Shared RkvIdProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("RkvId", GetType(System.String), GetType(WasteManagementSubmissionClosed))
	<Description("RKV Id der Liegenschaft/Objekt"), _
   Category("Abfallmanagement"), _
   DisplayName("RKV Id"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property RkvId() As System.String
		Get
			Return DirectCast(GetValue(RkvIdProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(RkvIdProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output filled from the PNR in BeaufPNR, so it depends on that lookup running first.
	''' </summary>
	Public Shared BeaufIdentProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BeaufIdent", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("Name des Beauftragten"), _
   Category("Abfallmanagement"), _
   DisplayName("Beauftragter Name"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property BeaufIdent() As String
		Get
			Return DirectCast(GetValue(BeaufIdentProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(BeaufIdentProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output PNR of the responsible person found for RkvId; Execute uses it as the key for the
	''' ident, e-mail and department lookups.
	''' </summary>
	Public Shared BeaufPNRProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BeaufPNR", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("PNR des Beauftragten"), _
   Category("Abfallmanagement"), _
   DisplayName("Beauftragter PNR"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property BeaufPNR() As String
		Get
			Return DirectCast(GetValue(BeaufPNRProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(BeaufPNRProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output e-mail of the responsible person, resolved from BeaufPNR.
	''' </summary>
	Public Shared BeaufEmailProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("BeaufEmail", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("E-Mail des Beauftragten"), _
   Category("Abfallmanagement"), _
   DisplayName("Beauftragter Email"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property BeaufEmail() As String
		Get
			Return DirectCast(GetValue(BeaufEmailProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(BeaufEmailProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output; the three department values share one department id that Execute derives once from
	''' BeaufPNR.
	''' </summary>
	Public Shared DienststelleNameProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("DienststelleName", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("Name der Dienststelle"), _
   Category("Abfallmanagement"), _
   DisplayName("Dienststelle"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property DienststelleName() As String
		Get
			Return DirectCast(GetValue(DienststelleNameProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(DienststelleNameProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output long department name for the department id derived from BeaufPNR.
	''' </summary>
	Public Shared DienststelleLongNameProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("DienststelleLongName", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("Langer Name der Dienststelle"), _
   Category("Abfallmanagement"), _
   DisplayName("Dienststelle Lang"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property DienststelleLongName() As String
		Get
			Return DirectCast(GetValue(DienststelleLongNameProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(DienststelleLongNameProperty, Value)
		End Set
	End Property

	''' <summary>
	''' Output department e-mail, from the same department id as the two entries above.
	''' </summary>
	Public Shared DienststelleEmailProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("DienststelleEmail", GetType(String), GetType(WasteManagementSubmissionClosed))
	<Description("E-Mail der Dienststelle"), _
   Category("Abfallmanagement"), _
   DisplayName("Dienststelle Email"), _
   Browsable(True), _
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property DienststelleEmail() As String
		Get
			Return DirectCast(GetValue(DienststelleEmailProperty), String)
		End Get
		Set(ByVal Value As String)
			SetValue(DienststelleEmailProperty, Value)
		End Set
	End Property

#End Region

#Region "NewCategory"
	Public Shared SubmissionClosedStringProperty As _
		   DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("SubmissionClosedString", GetType(System.String), GetType(WasteManagementSubmissionClosed))
	<Description("SubmissionClosedString"), _
	Category("SubmissionClosedString Category"), _
		Browsable(True), _
		DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
	Public Property SubmissionClosedString() As String
		Get
			' The getter does not read SubmissionClosedStringProperty but formats SubmissionClosed
			' instead: True gives "true", False gives "false".
			Return DirectCast(GetValue(SubmissionClosedProperty), Boolean).ToString().ToLower()
		End Get
		Set(ByVal Value As String)
			' Values written here are kept under SubmissionClosedStringProperty, while reads still
			' come from SubmissionClosed.
			SetValue(SubmissionClosedStringProperty, Value)
		End Set
	End Property

#End Region

#End Region

	''' <summary>
	''' Fills all outputs from the "FM" data source in dependency order: RkvId and Year give the
	''' closed flag, RkvId gives the responsible PNR, the PNR gives ident, e-mail and department id,
	''' and the department id gives the department's name, long name and e-mail.
	''' </summary>
	Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
		Dim oConfig = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		' Without a configuration service nothing is looked up and all outputs keep their previous
		' values.
		If oConfig Is Nothing = False Then

			Dim oDataSource = oConfig.GetOrCreateDatasource("FM")

			' CInt turns Year "2024" into 2024; non-numeric text throws and ends Execute with that
			' exception.
			SubmissionClosed = TORTERIO.BLL.FMAbfallLayer.SubmissionClosed(oDataSource, RkvId, CInt(Year))

			' Every following lookup depends on this PNR, so this call must stay before them.
			BeaufPNR = TORTERIO.BLL.FMAbfallLayer.GetBeauftragterFromRKVId(oDataSource, RkvId)

			BeaufIdent = TORTERIO.BLL.FMCommon.GetIdentFromPNR(oDataSource, BeaufPNR)
			BeaufEmail = TORTERIO.BLL.FMCommon.GetEmailFromPNR(oDataSource, BeaufPNR, False, "")

			' Looked up once and reused for the three department queries below.
			Dim dienststelleAbtId = TORTERIO.BLL.FMCommon.GetAbtIdFromPNR(oDataSource, BeaufPNR)
			DienststelleName = TORTERIO.BLL.FMCommon.GetDienststelleNameFromAbtId(oDataSource, dienststelleAbtId)
			DienststelleLongName = TORTERIO.BLL.FMCommon.GetDienststelleLongNameFromAbtId(oDataSource, dienststelleAbtId)
			DienststelleEmail = TORTERIO.BLL.FMCommon.GetDienststelleEmailFromAbtId(oDataSource, dienststelleAbtId)
		End If

		' Closed is returned in every path, so the activity completes right after the lookups.
		Return ActivityExecutionStatus.Closed
	End Function

End Class
