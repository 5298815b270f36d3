Imports System.Workflow.ComponentModel
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.BLL

<Serializable()> _
Public Class WasteCreateWFNextY
Inherits Activity

#Region "Properties"
	''' <summary>
	''' Year is held as text and converted to a number in Execute, so it must be a numeric string
	''' such as "2023".
	''' </summary>
	Public Shared YearProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Year", GetType(String), GetType(WasteCreateWFNextY))
	<Description("Eingabejahr"),
   Category("Immobilienberichte"),
   DisplayName("Eingabejahr"),
   Browsable(True),
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property Year() As String
		Get
			Return DirectCast(GetValue(YearProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(YearProperty, value)
		End Set
	End Property

	Public Shared RkvIdProperty As DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("RkvId", GetType(String), GetType(WasteCreateWFNextY))
	<Description("RKV Id der Liegenschaft/Objekt"),
   Category("Immobilienberichte"),
   DisplayName("RKV Id"),
   Browsable(True),
   DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property RkvId() As String
		Get
			Return DirectCast(GetValue(RkvIdProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(RkvIdProperty, value)
		End Set
	End Property

#End Region

	Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

		Dim oConfig = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

		If oConfig Is Nothing = False Then

			Dim oDataSource = oConfig.GetOrCreateDatasource("FM")
			' Implicit string-to-number conversion: Year "2023" gives 2024, so the submission is
			' prepared for the year after the entered one.
			Dim intThisYear As Int32 = Year + 1

			' Creation needs both: no submission event yet for this RkvId and year, and that
			' year's submission not closed; AndAlso skips the second query when an event already
			' exists.
			If BLL.FMCommon.AbfallEventExistsForSubmission(oDataSource, RkvId, intThisYear) = False AndAlso BLL.FMCommon.AbfallSubClosed(oDataSource, RkvId, intThisYear) = False Then
				Dim obj As New TORTERIO.BLL.AbfallEingabe(RkvId, intThisYear)
				' The AbfallEingabe carrying RkvId and the next year is passed as the payload of
				' an "Abfall"/"Submission" event keyed by RkvId.
				TORTERIO.PM.Runtime.ClientInterface.PMClient.CreateEvent(oDataSource, "Abfall", "Submission", RkvId, obj, 0)
			End If

		End If

		' Closed is returned whether or not an event was created.
		Return ActivityExecutionStatus.Closed
	End Function

End Class
