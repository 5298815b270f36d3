' Imports functional-location characteristic rows from a staging table, oldest first, into the
' room cleaning table or a room supplement table, all within one datasource transaction. Execute
' loads the unprocessed rows through GetData, disables three plan-change triggers, and routes each
' row through ImportData and UpdateLocationData to one of two update paths. A failing row is
' wrapped into the shared errors list and does not stop the loop. Each row is marked processed
' whether it failed or not. Afterwards the collected errors decide between commit and rollback,
' and they are written back to the staging table in either case.
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure

<Serializable()>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class API_ImportFunctionalLocation
	Inherits Activity

	''' <summary>
	''' Passed to the version lookup in UpdateReinigung to select the cleaning stock version.
	''' </summary>
	Private Const BER_ID_REINIGUNG As Integer = 5
	''' <summary>
	''' Written as GEWERK_ID on every cleaning row that UpdateReinigung inserts or updates.
	''' </summary>
	Private Const REIN_GEWERK_ID As Integer = 49
	''' <summary>
	''' Marks characteristics that are deliberately not imported, so Execute's aggregate check does
	''' not count them as failures.
	''' </summary>
	Private Const EXCEPTION_IGNORE As String = "ignore"

	Public Sub New()
		InitializeComponent()
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Private Sub InitializeComponent()
		Me.Name = "API_ImportFunctionalLocation"
	End Sub

#Region "Properties"

	''' <summary>
	''' Staging table that is read, marked processed and given the API errors; the name is inserted
	''' directly into SQL text.
	''' </summary>
	Public Shared FunctionalLocationTableNameProperty As DependencyProperty = DependencyProperty.Register("FunctionalLocationTableName", GetType(String), GetType(API_ImportFunctionalLocation))

	Public Property FunctionalLocationTableName() As String
		Get
			Return CStr(GetValue(FunctionalLocationTableNameProperty))
		End Get
		Set(value As String)
			SetValue(FunctionalLocationTableNameProperty, value)
		End Set
	End Property
	''' <summary>
	''' Target table for floor and ceiling characteristics in UpdateRaumZusatz.
	''' </summary>
	Public Shared RaumZusatzTableNameProperty As DependencyProperty = DependencyProperty.Register("RaumZusatzTableName", GetType(String), GetType(API_ImportFunctionalLocation))

	Public Property RaumZusatzTableName() As String
		Get
			Return CStr(GetValue(RaumZusatzTableNameProperty))
		End Get
		Set(value As String)
			SetValue(RaumZusatzTableNameProperty, value)
		End Set
	End Property
#End Region

#Region "Member variables"

	Private ds As TORTERIODataSource
	''' <summary>
	''' Filled by ImportData with one wrapper per failed row, whose InnerException holds the
	''' original error.
	''' </summary>
	Private errors As New List(Of Exception)

#End Region

	Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
		Dim ConfigurationService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
		' If the configuration service or the "FM" datasource is missing, nothing is imported and
		' the activity still closes normally.
		If ConfigurationService IsNot Nothing Then
			Dim datamandant As TORTERIODataSource = ConfigurationService.GetOrCreateDatasource("FM")
			Dim logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(ExportInventur))
			If datamandant IsNot Nothing Then
				ds = datamandant
				Try
					datamandant.BeginTransaction()
					' Triggers are switched off inside the transaction before any row is written
					' and switched back on just before the commit.
					DisableTriggers()
					Dim locations As List(Of FunctionalLocationData) = GetData()

					ImportData(locations)

					If errors.Count > 0 Then
						Dim aggEx = New AggregateException("Fehler beim Equipmentimport.", errors)
						' Handle throws a new AggregateException if any wrapped error's inner
						' Source is not "ignore", which sends control to the Catch and rolls back
						' the whole import; ignored characteristics alone still let it commit.
						aggEx.Handle(Function(ex) ex.InnerException.Source = EXCEPTION_IGNORE)
					End If
					EnableTriggers()

					datamandant.CommitTransaction()
				Catch ex As Exception
					logger.Error(ex.ToString, ex)
					datamandant.RollbackTransaction()
				End Try

				' Runs after either commit or rollback, so per-row errors are reported even when
				' the batch was rolled back.
				TORTERIO.BLL.API.APIHelperFunctions.SetAPIErrors(datamandant, Me.FunctionalLocationTableName, errors)
			End If
		End If
		Return ActivityExecutionStatus.Closed
	End Function


	Private Sub ImportData(data As List(Of FunctionalLocationData))
		For Each location In data
			Try
				UpdateLocationData(location)
			Catch ex As Exception
				errors.Add(New Exception(String.Format("{0}: Fehler beim Import.", location.API_UID), ex) With {
				.Source = location.API_UID.ToString
				})
			Finally
				' Runs in Finally, so a row is flagged processed whether its update succeeded or
				' threw.
				TORTERIO.BLL.API.APIHelperFunctions.SetProcessed(ds, Me.FunctionalLocationTableName, location.API_UID)
			End Try
		Next
	End Sub

	Private Sub UpdateLocationData(locationdata As FunctionalLocationData)
		Select Case locationdata.Characteristic
			Case "ZREINIGUNGSGRUPPE"
				UpdateReinigung(locationdata)
			' Matched with no action, so these rows raise no error and are simply marked
			' processed.
			Case "ZBODENBELAG"
			Case "ZBODENKONSTRUKTION", "ZDECKENART", "ZDECKENKONSTRUKTION"
				UpdateRaumZusatz(locationdata)
			Case Else
				' Source "ignore" lets Execute tolerate this error while it is still recorded for
				' the row.
				Throw New InvalidOperationException($"Merkmal {locationdata.Characteristic} wird nicht importiert.") With {.Source = EXCEPTION_IGNORE}
		End Select
	End Sub

	Private Sub UpdateRaumZusatz(locationdata As FunctionalLocationData)
		Dim upd As New TORTERIO.BLL.InsertUpateManager(ds, RaumZusatzTableName)

		With locationdata
			' Drops the first character of the characteristic to get the column name, e.g.
			' "ZDECKENART" writes column "DECKENART" with the row's Value.
			upd.AddDataParameter(.Characteristic.Substring(1, .Characteristic.Length - 1), .Value)
			upd.AddWhereParameter("rkv_id", TORTERIO.BLL.FMRaum.GetRaumIDFromTuersnr(ds, .Raumnummer))
		End With

		upd.PerformUpdate()
	End Sub

	Private Sub UpdateReinigung(locationdata As FunctionalLocationData)
		With locationdata
			Dim rkvid As String = TORTERIO.BLL.FMRaum.GetRaumIDFromTuersnr(ds, .Raumnummer)
			' Only the first six characters of the room ID are used for the version lookup; the ID
			' of the first returned row is taken, or Nothing if none.
			Dim versid = TORTERIO.BLL.FMVersionLayer.GetVersionBestandByBerIdAndRKVId(ds, BER_ID_REINIGUNG, rkvid.Substring(0, 6)).AsEnumerable().ElementAtOrDefault(0)?("ID")
			' Category lookup and interval parsing run before the version check, so their errors
			' are reported first.
			Dim reinkatid = GetReinKatID(locationdata.ValueDescription)
			Dim reinkat As ReinKat = ParseTalneTroReinkat(locationdata.ValueDescription)
			If Not TORTERIO.BLL.FMCommon.IsSomething(versid) Then
				Throw New Exception("Es wurde keine Reinigungsbestandsversion gefunden.")
			End If

			' An existing row for this room and version selects UPDATE; otherwise a new row is
			' inserted.
			Dim mode As TORTERIO.BLL.InsertUpateManager.Mode = If(ExistsRaumInReinigung(rkvid, versid), TORTERIO.BLL.InsertUpateManager.Mode.UPDATE, TORTERIO.BLL.InsertUpateManager.Mode.INSERT)

			Dim upd As New TORTERIO.BLL.InsertUpateManager(ds, "t_fm_reinigung")
			upd.AddDataParameter("REINKAT_ID", reinkatid)
			upd.AddDataParameter("RAUM_REIN_INT", reinkat.RaumReinInt)
			upd.AddDataParameter("RAUM_REIN_INT_EINHEIT", reinkat.RaumReinIntEinheit)
			' The second interval is always written as once weekly, whatever the category says.
			upd.AddDataParameter("RAUM_REIN_INTN", "1")
			upd.AddDataParameter("RAUM_REIN_INTN_EINHEIT", "WOECHENTLICH")

			' Key columns are passed together with the mode, so the manager can use them as match
			' conditions or as inserted values.
			upd.AddConditionalParameter("rkv_id", rkvid, mode)
			upd.AddConditionalParameter("VERS_ID", versid, mode)
			upd.AddConditionalParameter("GEWERK_ID", REIN_GEWERK_ID, mode)

			upd.PerformMode(mode, True, 0)
		End With
	End Sub

	Private Class ReinKat
		Public Property RaumReinInt As Integer?
		Public Property RaumReinIntEinheit As String
	End Class

	Private Class FunctionalLocationData
		Public Property Characteristic As String
		Public Property Value As String
		Public Property ValueDescription As String
		Public Property Raumnummer As String
		Public Property API_UID As Guid
	End Class

	Private Function ParseTalneTroReinkat(reinkat As String) As ReinKat
		' Without an underscore no interval can be read, so both interval fields are left empty.
		If Not reinkat.Contains("_") Then
			Return New ReinKat With {
			.RaumReinInt = Nothing,
			.RaumReinIntEinheit = Nothing
			}
		End If
		' Takes exactly two characters after the first underscore, e.g. "X_M3" gives "M3", then
		' MONATLICH and 3; fewer than two characters makes Substring throw.
		Dim IntervallString As String = reinkat.Substring(reinkat.IndexOf("_") + 1, 2)
		Dim intervallEinheit As String = Nothing

		' An unrecognised unit letter leaves the unit Nothing while the count is still parsed.
		Select Case IntervallString(0)
			Case "M"c
				intervallEinheit = "MONATLICH"
			Case "J"c
				intervallEinheit = "JAEHRLICH"
			Case "W"c
				intervallEinheit = "WOECHENTLICH"
		End Select

		Return New ReinKat With {
		.RaumReinInt = Integer.Parse(CStr(IntervallString.Chars(1))),
		.RaumReinIntEinheit = intervallEinheit
		}
	End Function

	Private Function GetReinKatID(reinkat As String) As Integer
		' Matches the category by its description; no match throws and fails the row.
		Dim result = ds.GetValue("select reinkat_id from t_reinkat where reinkat_bez = @reinkat", ds.GetNewParameter("reinkat", reinkat))
		If Not TORTERIO.BLL.FMCommon.IsSomething(result) Then
			Throw New Exception($"{reinkat} ist keine gültige Reinigungskategorie")
		End If
		Return CInt(result)
	End Function

	Private Function ExistsRaumInReinigung(rkvid As String, versid As Integer) As Boolean
		Dim erg = ds.GetValue("select rkv_id from t_fm_reinigung where rkv_id = @rkvid and vers_id = @versid",
							  ds.GetNewParameter("rkvid", rkvid),
							  ds.GetNewParameter("versid", versid))
		Return TORTERIO.BLL.FMCommon.IsSomething(erg)
	End Function

	Private Sub SetAPIError(row As System.Data.DataRow, errorData As String)
		ds.RunQuery($"UPDATE {FunctionalLocationTableName} SET API_error = @errordata WHERE API_UID = @uid",
					ds.GetNewParameter("@errordata", errorData),
					ds.GetNewParameter("@uid", row("api_uid")))
	End Sub

	Private Function GetData() As List(Of FunctionalLocationData)
		' Reads only unprocessed rows, ordered by API_RECEIVED so that older messages are applied
		' first.
		Dim importTable = ds.RunQuery($"SELECT * FROM {FunctionalLocationTableName} WHERE API_PROCESSED IS NULL ORDER BY API_RECEIVED ASC")
		Dim locations As New List(Of FunctionalLocationData)

		For Each row As DataRow In importTable.Rows
			locations.Add(New FunctionalLocationData With {
						 .API_UID = CType(row("API_UID"), Guid),
						 .Characteristic = row("Characteristic").ToString(),
						 .Raumnummer = row("ID").ToString(),
						 .Value = row("Value").ToString(),
						  .ValueDescription = row("valueDescription").ToString()
						  })
		Next

		Return locations
	End Function

	Private Shared triggers As New Dictionary(Of String, String) From {{"a", "b"}}

	Private Sub DisableTriggers()
		ChangeTriggers(False)
	End Sub

	Private Sub EnableTriggers()
		ChangeTriggers(True)
	End Sub

	Private Sub ChangeTriggers(enableTriggers As Boolean)
		Dim triggerstate As String = If(enableTriggers, "ENABLE", "DISABLE")
		' Each of the three plan-change triggers is switched with its own statement, and all of
		' them run through the same datasource and transaction.
		ds.ExcecuteNonQuery(String.Format("{0} TRIGGER dbo.PlanChangeTrigger_T_FM_Reinigung on dbo.T_FM_Reinigung", triggerstate))
		ds.ExcecuteNonQuery(String.Format("{0} TRIGGER dbo.PlanChangeTrigger_T_FM_BELEGKOSTEN on dbo.T_FM_BELEGKOSTEN", triggerstate))
		ds.ExcecuteNonQuery(String.Format("{0} TRIGGER dbo.PlanChangeTrigger_T_FM_BELEGFLAECHE on dbo.T_FM_BELEGFLAECHE", triggerstate))
	End Sub
End Class
