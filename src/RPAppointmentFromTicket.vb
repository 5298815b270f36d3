' Turns a room-planning ticket into a reservation. LoadTicket fetches the ticket named by TicketID
' and flattens the XML in its Ticket column into ordinary columns. The code then finds the
' ticket's room, inserts a row into T_TP_ITEMS_POINTS built from the ticket fields, and reads the
' new AutoID back into AppointmentID. Finally it saves the ticket with a final status. All queries
' go through the "FM" data source from DefaultConfigurationService; without that service the
' activity just closes.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Compiler

Imports TORTERIO.PM.Communication
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports System.Data.Common

<Serializable()> _
Public Class RPAppointmentFromTicket
    Inherits Activity

    ''' <summary>
    ''' Input passed to the ticket query as the ticket filter; LoadTicket reads it.
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(System.String), GetType(RPAppointmentFromTicket))

    Public Property TicketID() As String
        Get
            Return CType(Me.GetValue(TicketIDProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(TicketIDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Output: set only after the insert, to the AutoID read back for the new point; left unchanged
    ''' on every other path.
    ''' </summary>
    Public Shared AppointmentIDProperty As DependencyProperty = DependencyProperty.Register("AppointmentID", GetType(System.String), GetType(RPAppointmentFromTicket))

    Public Property AppointmentID() As String
        Get
            Return CType(Me.GetValue(AppointmentIDProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(AppointmentIDProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Excluded from serialization, so Execute creates the logger again on each run before any path
    ''' uses it.
    ''' </summary>
    <NonSerialized()>
    Friend Log As log4net.ILog

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim configService As TORTERIO.PM.BasicActivities.DefaultConfigurationService
        Dim ds As TORTERIO.XMLStructure.TORTERIODataSource = Nothing
        configService = executionContext.GetService(GetType(TORTERIO.PM.BasicActivities.DefaultConfigurationService))

        If Not configService Is Nothing Then
            ds = configService.GetOrCreateDatasource("FM")

            Me.Log = log4net.LogManager.GetLogger(GetType(RPAppointmentFromTicket))

            'Ticket laden
            Dim TicketRow As DataRow = LoadTicket(ds)
            ' LoadTicket returns Nothing unless the query yields exactly one row, and then only a
            ' warning is logged. A ticket without a raum column is left untouched.
            If Not TicketRow Is Nothing Then
                'pruefen ob das Ticket ein Raumplanung Ticket ist
                If TicketRow.Table.Columns.Contains("raum") Then
                    'pruefen ob ein Raum angegeben ist
                    If TicketRow.Item("raum").ToString <> String.Empty Then
                        ' The first item whose RKV_ID equals the ticket's room supplies the
                        ' reference id. No match ends the method with no insert and no change to
                        ' the ticket.
                        Dim raume As DataTable = ds.RunQuery("SELECT * from T_TP_ITEMS WHERE RKV_ID=@rkvid", New DbParameter() {ds.GetNewParameter("@rkvid", TicketRow("raum").ToString)})
                        If Not raume Is Nothing AndAlso raume.Rows.Count > 0 Then
                            Dim rID As Object
                            rID = raume.Rows(0).Item("AutoID")
                            Dim sql As String
                            ' Besides the parameters, every row gets Status 3, one person and one
                            ' adult, no children, zero days, zero price and Verpflegung 'keine'.
                            ' Start and end are passed as text and converted on the server by
                            ' dbo.FromX14Date.
                            sql = "INSERT INTO T_TP_ITEMS_POINTS (ItemRefID,PointName,StartTime,EndTime,PERSON_PNR,PERSON_NAME,PERSON_TEL,PERSON_EMAIL,VARIANTE,AUSSTATTUNG_BEAMER,AUSSTATTUNG_MIKROFON,AUSSTATTUNG_DURCHSAGEN,TEILNEHMER_PNR,TEILNEHMER_FIRMA,TEILNEHMER_NAME,TEILNEHMER_ANZAHL,Status,PersAnzahl,PersAnzahlErw,PersAnzahlKinder,DauerTage,Verpflegung,Preis,LEISTUNGEN)" & vbNewLine
                            sql &= "VALUES (@refid,@name,dbo.FromX14Date(@von),dbo.FromX14Date(@bis),@pnr,@ident,@tel,@email,@var,@beam,@mic,@durch,@teilpnr,@teilfirma,@teilname,@teilanzahl,3,1,1,0,0,'keine',0,@leist)"
                            Dim beschr As String = ""
                            Dim zeitvon As String = ""
                            Dim zeitbis As String = ""
                            Dim pnr As String = ""
                            Dim person As String = ""
                            Dim tel As String = ""
                            Dim email As String = ""
                            Dim bestuhlung As String = ""
                            ' These three equipment flags stay False because nothing below assigns
                            ' them, so the insert always stores False.
                            Dim beamer As Boolean = False
                            Dim mikro As Boolean = False
                            Dim durchsagen As Boolean = False
                            Dim teilpnr As String = ""
                            Dim teilname As String = ""
                            ' Sent as -1 when the ticket names no company; the participant count
                            ' likewise defaults to 0.
                            Dim teilfirma As Integer = -1
                            Dim teilAnzahl As Integer = 0
                            Dim ausstattung As String = ""

                            If TicketRow.Table.Columns.Contains("beschr") Then
                                beschr = TicketRow.Item("beschr").ToString
                            End If
                            If TicketRow.Table.Columns.Contains("zeitvon") Then
                                zeitvon = TicketRow.Item("zeitvon").ToString
                            End If
                            If TicketRow.Table.Columns.Contains("zeitbis") Then
                                zeitbis = TicketRow.Item("zeitbis").ToString
                            End If
                            ' Personnel numbers are stored with a trailing ';'. "4711" becomes
                            ' "4711;", "4711;" stays as it is, and an empty value becomes ";". The
                            ' participant numbers below follow the same rule.
                            If TicketRow.Table.Columns.Contains("pnr") Then
                                pnr = TicketRow.Item("pnr").ToString
                                If Not pnr.EndsWith(";") Then
                                    pnr &= ";"
                                End If
                            End If
                            If TicketRow.Table.Columns.Contains("person") Then
                                person = TicketRow.Item("person").ToString
                            End If
                            If TicketRow.Table.Columns.Contains("Email") Then
                                email = TicketRow.Item("Email").ToString
                            End If
                            ' Main number and extension are joined by a space, and only when both
                            ' columns exist.
                            If TicketRow.Table.Columns.Contains("HauptNrBez") AndAlso TicketRow.Table.Columns.Contains("Klappe") Then
                                tel = TicketRow.Item("HauptNrBez").ToString & " " & TicketRow.Item("Klappe").ToString
                            End If
                            ' The seating name is replaced by its AutoID from
                            ' T_TP_AUFSTELLUNGSVARIANTEN. An unknown name or a NULL id leaves the
                            ' variant as an empty string.
                            If TicketRow.Table.Columns.Contains("bestuhlung") AndAlso TicketRow.Item("bestuhlung").ToString <> String.Empty Then
                                Dim bestuhlungTable As DataTable = ds.RunQuery("SELECT AutoID FROM T_TP_AUFSTELLUNGSVARIANTEN WHERE ItemName = @itemname", New DbParameter() {ds.GetNewParameter("@itemname", TicketRow.Item("bestuhlung").ToString)})
                                If Not bestuhlungTable Is Nothing AndAlso bestuhlungTable.Rows.Count > 0 Then
                                    Dim bestuhlungID As Object
                                    bestuhlungID = bestuhlungTable.Rows(0).Item(0)
                                    If Not IsDBNull(bestuhlungID) Then
                                        bestuhlung = bestuhlungID
                                    End If
                                End If
                            End If
                            If TicketRow.Table.Columns.Contains("Ausstattung") Then
                                ausstattung = TicketRow.Item("Ausstattung").ToString
                            End If
                            If TicketRow.Table.Columns.Contains("TeilnehmerPNR") Then
                                teilpnr = TicketRow.Item("TeilnehmerPNR").ToString
                                If Not teilpnr.EndsWith(";") Then
                                    teilpnr &= ";"
                                End If
                            End If
                            If TicketRow.Table.Columns.Contains("Teilnehmer") Then
                                teilname = TicketRow.Item("Teilnehmer").ToString
                            End If
                            ' The Object value is compared late-bound with the empty string. CInt
                            ' then throws on non-numeric text, which leaves Execute before the
                            ' insert with the ticket unchanged. The participant count behaves the
                            ' same way.
                            If TicketRow.Table.Columns.Contains("TeilnehmerFirma") AndAlso TicketRow.Item("TeilnehmerFirma") <> String.Empty Then
                                teilfirma = CInt(TicketRow.Item("TeilnehmerFirma").ToString)
                            End If
                            If TicketRow.Table.Columns.Contains("TeilnehmerAnzahl") AndAlso TicketRow.Item("TeilnehmerAnzahl") <> String.Empty Then
                                teilAnzahl = CInt(TicketRow.Item("TeilnehmerAnzahl").ToString)
                            End If

                            Dim params As New List(Of DbParameter)
                            params.Add(ds.GetNewParameter("@refid", rID))
                            params.Add(ds.GetNewParameter("@name", beschr))
                            params.Add(ds.GetNewParameter("@von", zeitvon))
                            params.Add(ds.GetNewParameter("@bis", zeitbis))
                            params.Add(ds.GetNewParameter("@pnr", pnr))
                            params.Add(ds.GetNewParameter("@ident", person))
                            params.Add(ds.GetNewParameter("@tel", tel))
                            params.Add(ds.GetNewParameter("@email", email))
                            params.Add(ds.GetNewParameter("@var", bestuhlung))
                            params.Add(ds.GetNewParameter("@beam", beamer))
                            params.Add(ds.GetNewParameter("@mic", mikro))
                            params.Add(ds.GetNewParameter("@durch", durchsagen))
                            params.Add(ds.GetNewParameter("@teilpnr", teilpnr))
                            params.Add(ds.GetNewParameter("@teilfirma", teilfirma))
                            params.Add(ds.GetNewParameter("@teilname", teilname))
                            params.Add(ds.GetNewParameter("@teilanzahl", teilAnzahl))
                            params.Add(ds.GetNewParameter("@leist", ausstattung))


                            ' This runs outside the status Try below, so a failed insert
                            ' propagates without the ticket being marked.
                            ds.ExcecuteNonQuery(sql, params.ToArray)


                            Dim pointID As Object = Nothing
                            ' The highest AutoID among points with this PointName is taken as the
                            ' new appointment's id.
                            Dim pointTable As DataTable = ds.RunQuery("SELECT max(AutoID) from T_TP_ITEMS_POINTS where PointName = @pointname", New DbParameter() {ds.GetNewParameter("@pointname", beschr)})
                            If Not pointTable Is Nothing AndAlso pointTable.Rows.Count > 0 Then
                                pointID = pointTable.Rows(0).Item(0)
                            End If
                            AppointmentID = CStr(pointID)
                            'Ticket schliessen
                            Try
                                ' On success the ticket is locked with status Reservierung
                                ' angelegt and the point id in HID. If anything here fails,
                                ' including the save, the error is logged and a second save
                                ' records !!!Fehler!!!. A failure in that second save propagates.
                                TicketRow.Item("Status") = "Reservierung angelegt"
                                TicketRow.Item("Editable") = False
                                TicketRow.Item("HID") = pointID.ToString
                                TORTERIO.BLL.FMTicketLayer.SaveTicket(ds, TicketRow, 0)
                            Catch ex As Exception
                                Log.Error(ex.ToString, ex)
                                TicketRow.Item("Status") = "!!!Fehler!!!"
                                TicketRow.Item("Editable") = False
                                TORTERIO.BLL.FMTicketLayer.SaveTicket(ds, TicketRow, 0)
                            End Try
                        End If
                    Else
                        ' An empty room is recorded on the ticket itself, and the ticket is
                        ' locked.
                        Log.Warn("Kein Raum angegeben!")
                        TicketRow.Item("Status") = "!!!Kein Raum angegeben!!!"
                        TicketRow.Item("Editable") = False
                        TORTERIO.BLL.FMTicketLayer.SaveTicket(ds, TicketRow, 0)
                    End If
                End If
            Else
                Log.Warn("Keine Geräteart angegeben!")
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Builds a detached one-row table from the query's columns, minus Ticket, plus one text column
    ''' for each child element name in the Ticket XML. A query column wins over an element of the
    ''' same name. Example: columns ID and Ticket with Ticket =
    ''' &lt;Ticket&gt;&lt;raum&gt;R1&lt;/raum&gt;&lt;/Ticket&gt; yield a row with ID and raum =
    ''' "R1".
    ''' </summary>
    Private Function LoadTicket(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource) As DataRow
        Dim stable As New DataTable
        Dim ta As DataTable = TORTERIO.BLL.FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, TicketID)
        ' Zero or several matching tickets give Nothing.
        If ta.Rows.Count = 1 Then
            Dim _workRow As DataRow = ta.Rows(0)
            Dim typeid As String
            If Not _workRow.Table.Columns.Contains("TYPE_UID") Then
                typeid = _workRow.Item("TYPE_ID").ToString
            Else
                typeid = _workRow.Item("TYPE_UID").ToString
            End If

            Dim BaseColumnNames As New List(Of String)
            For Each col As DataColumn In ta.Columns
                If col.ColumnName <> "Ticket" Then
                    stable.Columns.Add(col.ColumnName, col.DataType)
                    BaseColumnNames.Add(col.ColumnName)
                End If
            Next

            Dim x As XElement = XElement.Parse(_workRow.Item("Ticket"))
            For Each el As XElement In x.Elements
                ' A repeated element name adds only one column, which is filled below from the
                ' first such element.
                If Not stable.Columns.Contains(el.Name.LocalName) Then
                    stable.Columns.Add(el.Name.LocalName)
                End If
            Next

            Dim drnew As DataRow = stable.NewRow
            x = XElement.Parse(_workRow.Item("Ticket"))
            For Each col As DataColumn In stable.Columns
                If BaseColumnNames.Contains(col.ColumnName) Then
                    drnew.Item(col.ColumnName) = _workRow.Item(col.ColumnName)
                Else
                    drnew.Item(col.ColumnName) = If(x.Element(col.ColumnName) IsNot Nothing, x.Element(col.ColumnName).Value, String.Empty)
                End If
            Next
            stable.Rows.Add(drnew)
            ' Marks the row Unchanged, so the edits Execute makes are the row's only pending
            ' changes when it is saved.
            stable.AcceptChanges()

            Return If(stable.Rows.Count > 0, stable.Rows(0), Nothing)
        Else
            Return Nothing
        End If
    End Function
End Class
