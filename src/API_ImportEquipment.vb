' Imports pending equipment rows from the staging table named by EquipmentTableName into the PIDX
' index, an inventory entry and a room assignment. Execute gets the "FM" data source, reads the
' open rows through GetData, and then works inside one transaction. In that transaction it
' disables a trigger on PIDX_ASSIGNS, handles each row according to its API_Method, marks each row
' processed, re-enables the trigger and commits. Per-row failures are gathered in errors and
' written back with SetAPIErrors, while an exception outside the row handling rolls back the whole
' batch.
Imports System.Workflow.ComponentModel
Imports System.ComponentModel
Imports log4net
Imports TORTERIO.XMLStructure
Imports System.Drawing
Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Exceptions
Imports TORTERIO.BLL.API

Partial Public Class API_ImportEquipment
    Inherits Activity

    ''' <summary>
    ''' Holds one wrapped exception per failed row, each with the row's API_UID as Source and the
    ''' original exception as InnerException; the filter after the loop relies on that
    ''' InnerException being set.
    ''' </summary>
    Private errors As New List(Of Exception)

    ''' <summary>
    ''' Assigned in Execute before any helper runs; DeleteEquipment, the InsertUpdate methods and
    ''' GetData all query through it.
    ''' </summary>
    Private ds As TORTERIODataSource

#Region " Attributes, Properties "

    Private ReadOnly refinvid As Object = Guid.Parse("0B86EBE1-C86F-45DB-8247-5566B10248BF")
    Private ReadOnly typeinv As Object = Guid.Parse("506734CF-2D9B-4F49-BE3D-65DE3ED46521")
    ''' <summary>
    ''' Serves as the XID key when InsertUpdateAssigns reads, deletes and writes rows of
    ''' PIDX_ASSIGNS.
    ''' </summary>
    Private ReadOnly xidinv As Object = Guid.Parse("BA1843A6-66B5-42FA-B232-005B224181C7")


    Public Shared EquipmentTableNameProperty As DependencyProperty = DependencyProperty.Register("EquipmentTableName", GetType(String), GetType(API_ImportEquipment))


    ''' <summary>
    ''' Concatenated into the FROM clause of GetData and passed as the table name to SetProcessed
    ''' and SetAPIErrors.
    ''' </summary>
    Public Property EquipmentTableName As String
        Get
            Return MyBase.GetValue(EquipmentTableNameProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(EquipmentTableNameProperty, value)
        End Set
    End Property

#End Region


    Protected Overrides Function Execute(ByVal executionContext As Workflow.ComponentModel.ActivityExecutionContext) As Workflow.ComponentModel.ActivityExecutionStatus
        Dim runtime As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        ' Without the configuration service or a data source, nothing is imported and the activity
        ' still closes.
        If Not runtime Is Nothing Then
            Dim ds As TORTERIODataSource = runtime.GetOrCreateDatasource("FM")

            Dim _log As ILog = log4net.LogManager.GetLogger(GetType(API_ImportEquipment))

            If Not ds Is Nothing Then
                Me.ds = ds

                Try
                    ' The staging rows are read before BeginTransaction, so the read itself is not
                    ' part of the transaction.
                    Dim dt As DataTable = GetData()

                    ds.BeginTransaction()
                    ' The trigger stays off while the rows are processed; the ENABLE after the
                    ' loop turns it back on before the commit.
                    ds.ExcecuteNonQuery("DISABLE TRIGGER EQUIPMENTLOCATION_TORTERIO_DOX_PIDX_ASSIGNS on [torterio_dox].[PIDX_ASSIGNS]")

                    ' processedcount is incremented after the debug log, so the message counts
                    ' rows finished before the current one, e.g. "0 von 5" for the first of five
                    ' rows.
                    Dim rowcount As Integer = dt.Rows.Count
                    Dim processedcount As Integer = 0

                    For Each dr As DataRow In dt.Rows
                        ' Pads a year to a full date: "1998" becomes "19980101", and a full
                        ' "19980615" becomes "199806150101" cut back to "19980615"; an empty
                        ' column stays empty.
                        Dim constructionyear As String = If(dr("constructionyear").ToString().Length > 0, (dr("constructionyear").ToString() & "0101").Substring(0, 8), "")
                        Dim _equipment As TalneTroEquipment
                        Dim _equipmentExists As Boolean
                        Try

                            _equipment = New TalneTroEquipment(ds, dr("equipmentNumber").ToString(), dr("constructiontype").ToString(), dr("raumrkvid").ToString(), dr("API_UID"), dr) With {.Description = dr("description").ToString()}
                            ' "00000000" means no date; any other value must parse as yyyyMMdd,
                            ' and a parse failure ends up in the per-row Catch.
                            _equipment.Anschaffungsdatum = If(dr("validFrom") <> "00000000", Date.ParseExact(CStr(dr("validFrom")), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), CType(Nothing, Date?))
                            ' Both "00000000" and "99991231" mean no end of life.
                            _equipment.TechLebensende = If(dr("ValidTo") = "00000000" OrElse dr("ValidTo") = "99991231", CType(Nothing, Date?), Date.ParseExact(CStr(dr("ValidTo")), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
                            _equipment.Inbetriebnahme = If(dr("StartupDate") = "00000000", CType(Nothing, Date?), Date.ParseExact(CStr(dr("StartupDate")), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
                            _equipment.Kostenstelle = dr("CostCenter").ToString()
                            _equipment.Typenbezeichnung = dr("ModelNumber").ToString()
                            _equipment.Pruefnummer = dr("ManufactPartNo").ToString()
                            ' A year of "0000" arrives here as "00000101" and is treated like an
                            ' empty year.
                            _equipment.Baujahr = If(constructionyear = "00000101" OrElse constructionyear = "", CType(Nothing, Date?), Date.ParseExact(constructionyear, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
                            _equipment.Hersteller = dr("manufacturer").ToString()
                            ' Exists is read once, and every branch below decides on this value.
                            _equipmentExists = _equipment.Exists


                            ' A method other than these four matches no case, so the row is only
                            ' marked processed, without an error.
                            Select Case dr("API_Method")
                                ' POST only inserts, refuses an existing number, and skips
                                ' inactive rows with a log entry.
                                Case "POST"
                                    ' Anlegen oder Aktualisieren
                                    If dr("inactive") = 1 Then
                                        _log.Info($"Equipment {_equipment.HID.ToString()}ist deaktiviert. Wird nicht importiert")
                                    Else

                                        If _equipmentExists Then
                                            Throw New DataRowDataException("Kann Equipment nicht anlegen, mit dieser EquipmentNumber existiert bereits ein Equipment", dr, Nothing)
                                        Else
                                            ' Anlegen
                                            InsertUpdateEquipment(_equipment, InsertUpateManager.Mode.Insert)
                                        End If
                                    End If
                                Case "PUT"
                                    ' Aktualisieren
                                    If Not _equipmentExists Then
                                        Throw New DataRowDataException("Kann Equipment nicht ändern, kein existierender Datensatz mit dieser Equipmentnummer gefunden.", dr, Nothing)
                                    Else
                                        InsertUpdateEquipment(_equipment, InsertUpateManager.Mode.Update)
                                    End If
                                ' GET acts as an upsert: an existing inactive row is deactivated,
                                ' an existing active row is updated, and a missing row is inserted
                                ' even when it is inactive.
                                Case "GET"
                                    If _equipmentExists Then
                                        If dr("inactive") = 1 Then
                                            DeleteEquipment(_equipment.HID)
                                        Else
                                            InsertUpdateEquipment(_equipment, InsertUpateManager.Mode.Update)
                                        End If
                                    Else
                                        InsertUpdateEquipment(_equipment, InsertUpateManager.Mode.Insert)
                                    End If
                                Case "DELETE"
                                    ' Löschen
                                    If Not _equipmentExists Then
                                        Throw New DataRowDataException("Kann Equipment nicht löschen, kein existierender Datensatz mit dieser Equipmentnummer gefunden.", dr, Nothing)
                                    Else
                                        DeleteEquipment(_equipment.HID)
                                    End If
                            End Select

                        Catch ex As Exception
                            ' Source carries the API_UID, the same key SetProcessed receives for
                            ' this row.
                            errors.Add(New Exception($"{dr("API_UID")}: Fehler beim Import", ex) With {.Source = dr("API_UID").ToString()})
                        Finally
                            ' Runs for success and failure alike, so a failed row is marked too.
                            APIHelperFunctions.SetProcessed(ds, EquipmentTableName, dr("API_UID"))
                        End Try
                        LogHandler.LogDebug(Me.GetType(), $"Equipment {dr("API_UID")} abgearbeitet. {processedcount} von {rowcount}")
                        processedcount += 1
                    Next
                    ds.ExcecuteNonQuery("ENABLE TRIGGER EQUIPMENTLOCATION_TORTERIO_DOX_PIDX_ASSIGNS on [torterio_dox].[PIDX_ASSIGNS]")

                    If Not errors.Count = 0 Then
                        Dim ag As New AggregateException("Fehler beim Equipmentimport.", errors)
                        ' Handle throws a new AggregateException if any inner message lacks one of
                        ' these prefixes; e.g. a POST on an existing number fails with "Kann
                        ' Equipment nicht anlegen", which matches none, so the outer Catch rolls
                        ' back the whole batch, including the processed marks, and SetAPIErrors is
                        ' skipped.
                        ag.Handle(Function(ex) ex.InnerException.Message.StartsWith("Das angegebene Equipment hat keine Raumzuweisung") OrElse
                                               ex.InnerException.Message.StartsWith("Es wurde kein passendes Überelement gefunden") OrElse
                                               ex.InnerException.Message.StartsWith("Es wurde kein Type für") OrElse
                                               ex.InnerException.Message.StartsWith("Die angegebene Equipmentnummer hat") OrElse
                                               ex.InnerException.Message.StartsWith("Es wurde kein Equipmenttype angegeben"))
                        ' Reached only when every error was tolerated; the full list is still
                        ' written.
                        APIHelperFunctions.SetAPIErrors(ds, EquipmentTableName, errors)
                    End If

                    ds.CommitTransaction()

                Catch ex As Exception
                    ' The error is only logged; the activity still returns Closed.
                    ds.RollbackTransaction()
                    _log.Error(ex.Message, ex)
                End Try
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    Private Shared Function GetHID(row As DataRow) As HID
        Return New HID("INV-" & row.Item("equipmentNumber").ToString().PadLeft(18, "0"c).Replace("-", "_"))
    End Function

    ''' <summary>
    ''' Soft delete: the PIDX row is kept with its state set to Deactivated and its change date and
    ''' user set; the inventory and assignment rows are not touched.
    ''' </summary>
    Private Sub DeleteEquipment(HID As HID)
        ' löschen
        Dim p() As System.Data.Common.DbParameter =
            {
                ds.GetNewParameter("@delstate", PIDXEntryState.Deactivated),
                ds.GetNewParameter("@hid", HID.ToString())
            }
        ds.RunQuery("UPDATE TORTERIO_DOX.PIDX SET STATE = @delstate, chdat=GETDATE(), chuid=0 WHERE HID = @hid", p)
    End Sub

    ''' <summary>
    ''' PIDX first, then the inventory entry, both with the caller's mode; the assignment step
    ''' chooses its own mode from what it finds.
    ''' </summary>
    Private Sub InsertUpdateEquipment(equipment As TalneTroEquipment, mode As InsertUpateManager.Mode)

        InsertUpdatePIDX(equipment, mode)
        InsertUpdateInventar(equipment, mode)
        InsertUpdateAssigns(equipment)
    End Sub

    Private Sub InsertUpdatePIDX(equipment As TalneTroEquipment, mode As InsertUpateManager.Mode)

        ' GetData joins PIDX to the staging rows on serialnr2 = equipmentnumber, so SerialNr2 is
        ' what links later imports back to this entry.
        Dim pidx As New PIDXEntry(equipment, PIDXEntryState.Active) With {.SerialNr2 = equipment.Nummer}
        pidx.WriteToDB(ds, equipment.ExistingPIDXEntry, mode)

    End Sub

    Private Sub InsertUpdateInventar(equipment As TalneTroEquipment, mode As InsertUpateManager.Mode)
        Dim inv As New WICommonEntry(ds, equipment)
        inv.WriteToDB(mode, equipment.ExistingWIEntry)
    End Sub

    Private Sub InsertUpdateAssigns(equipment As TalneTroEquipment)
        ' ASSIGNS (was zu finden, wenn noch nicht vorhanden, anlegen. Wenn abweichend, ändern. Beziehung Ort: Equipment ist 1:1)
        Dim mode As InsertUpateManager.Mode
        Dim raumid As String = equipment.Raum
        ' Looks up the current assignment of this equipment; the comment below assumes at most
        ' one, and only the first row is compared.
        Dim tb As DataTable = ds.RunQuery("select id1, id2 FROM torterio_dox.PIDX_ASSIGNS WHERE ID1 = @hid AND XID = @xid",
                                          ds.GetNewParameter("@hid", equipment.HID.ToString()),
                                          ds.GetNewParameter("@xid", xidinv))
        Dim exists As Boolean = tb.Rows.Count > 0

        ' Each equipment has one assignment. An empty room removes an existing one, a different
        ' room updates it, an equal room leaves it, and no existing row leads to an insert when a
        ' room is given.
        If exists AndAlso String.IsNullOrEmpty(raumid) Then
            ds.RunQuery("DELETE FROM torterio_dox.PIDX_ASSIGNS WHERE ID1 = @hid AND XID = @xid",
                        ds.GetNewParameter("@hid", equipment.HID.ToString()),
                        ds.GetNewParameter("@xid", xidinv))
            Exit Sub
        ElseIf exists AndAlso Not tb.Rows(0).Item("id2") = raumid Then
            mode = InsertUpateManager.Mode.Update
        ElseIf Not exists AndAlso String.IsNullOrEmpty(raumid) Then
            ' no room, no assignment
            Exit Sub
        ElseIf Not exists Then
            mode = InsertUpateManager.Mode.Insert
        ElseIf exists AndAlso tb.Rows(0).Item("id2") = raumid Then
            ' nothing to do
            Exit Sub
        End If

        Try
            Dim iup As New InsertUpateManager(ds, "torterio_dox.PIDX_ASSIGNS")
            iup.AddDataParameter("ID2", raumid)
            iup.AddConditionalParameter("XID", xidinv, mode)
            iup.AddConditionalParameter("ID1", equipment.HID.ToString(), mode)
            iup.PerformMode(mode, False, 0)
        Catch ex As Exception
            ' The cause is embedded as text, not as InnerException, so the per-row InnerException
            ' message starts with "Fehler beim Erstellen" and is not among the tolerated prefixes.
            Throw New Exception("Fehler beim Erstellen einer Raumzuordnung: " & ex.ToString())
        End Try


    End Sub

    Private Function GetData() As DataTable

        ' Returns only rows with API_PROCESSED null and equipmentType A, B or T, oldest
        ' API_RECEIVED first and shorter numbers first within one timestamp; the left joins keep
        ' rows without a room mapping or PIDX entry, whose joined columns come back as DBNull,
        ' which ToString in Execute turns into an empty string.
        Return ds.RunQuery("SELECT eq.*, raum.rkv_id  as raumrkvid, pidx.hid, pidx.uid, pidx.name, wi.anschaffungsdatum, wi.baujahr, wi.inbetriebname, wi.hersteller, wi.techlebensende, wi.kostenstelle, wi.pruefnummer, wi.typenbezeichnung " &
                           "FROM " & EquipmentTableName & " eq " &
                           "left join rkv.t_items_element_sap_tp raum on raum.sap_tp = eq.functionallocation " &
                           "left join torterio_dox.pidx pidx on pidx.serialnr2 = eq.equipmentnumber " &
                           "left join torterio_dox.ot_wi_common wi on wi.uid = pidx.uid " &
                           " WHERE API_PROCESSED IS NULL AND equipmentType in ('A','B','T') ORDER BY API_RECEIVED ASC, LEN(equipmentnumber)")

    End Function

    Private Function EquipmentExists(HID As HID) As Boolean
        Dim tb As DataTable = ds.RunQuery("SELECT [UID] FROM TORTERIO_DOX.PIDX WHERE HID = @hid", ds.GetNewParameter("@hid", HID.ToString()))
        Return tb.Rows.Count > 0
    End Function
End Class
