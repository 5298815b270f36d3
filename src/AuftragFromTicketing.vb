' Three workflow activities turn tickets into orders in the ATV_Auftrag table and read an order's
' status back. Each one gets the "FM" data source from the DefaultConfigurationService, does
' nothing if that service is missing, and always returns Closed. The batch and single activities
' work the same way. They load ticket rows and flatten each ticket's XML payload into columns.
' They build one order row per ticket that has no order yet and save it through
' FMAuftragsverwaltung. They then write the new order ID, a status and a lock flag back onto the
' ticket and attach the ticket's documents. CheckAuftragStatus only reads the StatusNum of one
' order into its Status property.
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' Batch activity that turns every open, unlinked ticket of one type into an order. Its inputs are
''' dependency properties, so workflow bindings can set them. Log is not serialized and is set again
''' on every run of Execute, before any ticket is processed.
''' </summary>
<Serializable()>
Public Class AuftragFromTicketing
    Inherits Activity

    ' Now the item that lets you hook into the System Log
    <NonSerialized()>
    Friend Log As log4net.ILog

    Public Shared TypeIDProperty As DependencyProperty = DependencyProperty.Register("TypeID", GetType(System.Int32), GetType(AuftragFromTicketing))

    ''' <summary>
    ''' Must be GUID text or empty. VB string comparison treats Nothing as equal to String.Empty, so
    ''' an unset value selects the unfiltered query in LoadTickets.
    ''' </summary>
    Public Shared TypeUIDProperty As DependencyProperty = DependencyProperty.Register("TypeUID", GetType(String), GetType(AuftragFromTicketing))

    ''' <summary>
    ''' Defaults to 1 through PropertyMetadata and is copied into the Bereich column of every order
    ''' created in this run.
    ''' </summary>
    Public Shared AtvBereichIdProperty As DependencyProperty = DependencyProperty.Register("AtvBereichId", GetType(Int32), GetType(AuftragFromTicketing), New PropertyMetadata(1))

    ' Now the property wrappers
    Public Property TypeID As Integer
        Get
            Return CType(Me.GetValue(TypeIDProperty), System.Int32)
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(TypeIDProperty, value)
        End Set
    End Property

    Public Property TypeUID As String
        Get
            Return GetValue(TypeUIDProperty)
        End Get
        Set(value As String)
            Me.SetValue(TypeUIDProperty, value)
        End Set
    End Property

    Public Property AtvBereichId As Integer
        Get
            Return GetValue(AtvBereichIdProperty)
        End Get
        Set(value As Integer)
            Me.SetValue(AtvBereichIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Tickets are processed one at a time inside their own Try, so one failing ticket is marked as
    ''' an error and the loop moves on to the next. An order number is drawn and an order is saved
    ''' for each ticket before the ticket is updated.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' first make sure we have a DefaultConfigurationService
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' now make sure the service allows us to access the configuration file
        If Not (configService Is Nothing) Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")


            ' Get the Logger
            Log = log4net.LogManager.GetLogger(GetType(AuftragFromTicketing))

            '1. Tickets mit TypeUID laden
            Dim dtTicket As DataTable = LoadTickets(ds)

            If dtTicket IsNot Nothing Then
                If dtTicket.Rows.Count > 0 Then

                    '2. Auftrag erzeugen
                    Dim dtAuftrag As DataTable = ds.RunQuery("select top 0 * from ATV_Auftrag")
                    ' "top 0" returns only the schema, as an empty table. The default values fill
                    ' any column that NewRow leaves unset. The three columns added afterwards are
                    ' not in the query result, so they are untyped (String).
                    dtAuftrag.Columns("StatusNum").DefaultValue = 10
                    dtAuftrag.Columns("StatusBem").DefaultValue = "Offen"
                    dtAuftrag.Columns("ParentID").DefaultValue = System.DBNull.Value
                    dtAuftrag.Columns("IsPos").DefaultValue = False
                    dtAuftrag.Columns("Kategorie").DefaultValue = 0
                    dtAuftrag.Columns.Add("Jahr")
                    dtAuftrag.Columns.Add("Nummer")
                    dtAuftrag.Columns.Add("ClosedState")

                    For Each ticket As DataRow In dtTicket.Rows
                        Try
                            ' A fresh number is drawn for each ticket, even one whose save later
                            ' fails.
                            Dim newNr As String = FMAuftragsverwaltung.NextAuftragsNr(ds)

                            Dim ar As DataRow = dtAuftrag.NewRow()
                            ar("Auftragsnummer") = newNr
                            ' Jahr gets the first four characters and Nummer the last six. For a
                            ' shorter number the two parts overlap: "12345678" gives Jahr "1234"
                            ' and Nummer "345678".
                            ar("Jahr") = Left(newNr, 4)
                            ar("Nummer") = Right(newNr, 6)
                            ' NAME, ID, beschr, ObjID, LiegID and CRUID are read without a
                            ' Contains check. A ticket table without any of them sends every
                            ' ticket into the Catch branch.
                            ar("Kurztitel") = ticket("NAME") & " " & ticket("ID")
                            Dim strKat As String = ""
                            Dim strSofort As String = ""
                            If dtTicket.Columns.Contains("kat") Then strKat = ticket("kat").ToString
                            If dtTicket.Columns.Contains("sofortmassnahme") Then strSofort = ticket("sofortmassnahme").ToString
                            ' With kat "Heizung" and sofortmassnahme "Abschalten", Langtitel is
                            ' "Heizung - Abschalten". With only kat it is "Heizung". With neither
                            ' it is an empty string, and the separator appears only when both
                            ' parts exist.
                            ar("Langtitel") = (If(strKat <> String.Empty, strKat, String.Empty) & If(strKat <> String.Empty AndAlso strSofort <> String.Empty, " - ", String.Empty) & If(strSofort <> String.Empty, strSofort, String.Empty))
                            ar("Bemerkung") = ticket("beschr")
                            ar("StatusNum") = 10
                            ' Explicitly overrides the "Offen" column default, so orders from
                            ' tickets can be told apart by StatusBem.
                            ar("StatusBem") = "Ticketing"

                            Dim gendate As Date
                            ' gendat is written only when the value parses as a date in the
                            ' current culture. Otherwise the column keeps its schema default.
                            If dtTicket.Columns.Contains("gendate") AndAlso ticket("gendate") IsNot Nothing AndAlso Date.TryParse(ticket("gendate"), gendate) Then
                                ar("gendat") = gendate
                            End If
                            If dtTicket.Columns.Contains("antragnr") Then ar("Antragnr") = ticket("antragnr").ToString

                            ' XML-derived columns hold String.Empty rather than DBNull for missing
                            ' elements, so an absent oekurz still writes an empty Dienststelle.
                            If ticket.Table.Columns.Contains("oekurz") Then ar("Dienststelle") = If(ticket("oekurz").ToString <> String.Empty, ticket("oekurz").ToString, String.Empty)
                            If ticket.Table.Columns.Contains("kostenstelle") Then ar("Kostenstelle") = If(ticket("kostenstelle").ToString <> String.Empty, ticket("kostenstelle"), String.Empty)


                            ' Location fallback chain: raum if present and non-empty, else ObjID,
                            ' else LiegID, else empty. A ticket with no raum, ObjID "" and LiegID
                            ' "L7" gets Standort "L7".
                            ar("Standort") = If(ticket.Table.Columns.Contains("raum") AndAlso ticket("raum").ToString <> String.Empty, ticket("raum").ToString, If(ticket("ObjID").ToString <> String.Empty, ticket("ObjID").ToString, If(ticket("LiegID").ToString <> String.Empty, ticket("LiegID").ToString, String.Empty)))
                            ar("Beginndatum") = Now()

                            If dtTicket.Columns.Contains("bearb") Then ar("Bearbeiter") = ticket("bearb")
                            ' Looks up the person number of the user whose UID is in the ticket's
                            ' CRUID column.
                            ar("Auftraggeber") = FMCommon.GetPNRbyUID(ds, ticket("CRUID"))
                            'GenTyp auf ATV=1 setzen, damit der Auftrag in der Übersicht angezeigt werden kann
                            ar("GenTyp") = If(ticket.Table.Columns.Contains("gentyp"), If(ticket("gentyp").ToString <> String.Empty, ticket("gentyp").ToString, 1), 1)
                            ' GetKategorien is queried again for each ticket. Single quotes are
                            ' doubled so the RowFilter literal stays valid: "O'Neil" becomes
                            ' 'O''Neil'. The first match supplies the ID, and no match leaves the
                            ' column default 0.
                            If dtTicket.Columns.Contains("kat") AndAlso ticket("kat").ToString <> String.Empty Then
                                Dim dvKat As DataView = FMAuftragsverwaltung.GetKategorien(ds).DefaultView
                                dvKat.RowFilter = "Kategorie='" & ticket("kat").ToString.Replace("'", "''") & "'"
                                If dvKat.Count > 0 Then
                                    ar("Kategorie") = dvKat(0)("ID")
                                End If
                            End If
                            'default Bereich 1
                            ar("Bereich") = AtvBereichId

                            ' The returned ID links the ticket to its order and is used by the
                            ' document and event calls below.
                            Dim newActionId As Integer = FMAuftragsverwaltung.SaveAuftrag(ds, ar, 0)

                            ' These changes go to the in-memory row built by LoadTickets, and
                            ' SaveTicket then persists that row. Editable = False locks the
                            ' ticket.
                            ticket("Status") = "Auftrag erstellt"
                            ticket("AT_ID") = newActionId
                            ticket("Editable") = False

                            '3 Ticket mit ID des erzeugten Auftrags speichern
                            FMTicketLayer.SaveTicket(ds, ticket, 0)

                            ' Runs after the ticket save, so a failure here reaches the Catch with
                            ' the order already created and the ticket already linked.
                            FMTicketLayer.AddDocsToAuftrag(ds, ticket("ID"), newActionId)

                            '4 Event raisen
                            PMClient.AbortEvent(ds, "Ticketing", "Ticket", ticket("ID"))

                        Catch ex As Exception
                            ' The ticket is saved again with the error status. If the failure came
                            ' after AT_ID was set, the saved ticket still carries the new order
                            ' ID. If it came earlier, AT_ID stays empty.
                            Log.Error(ex.ToString, ex)
                            ticket("Status") = "!!!Fehler!!!"
                            ticket("Editable") = False
                            FMTicketLayer.SaveTicket(ds, ticket, 0)
                        End Try

                    Next

                End If
            End If


        End If

        ' Closed is returned even when tickets failed, because errors show only in the log and in
        ' the ticket status.
        Return ActivityExecutionStatus.Closed

    End Function

    ''' <summary>
    ''' Builds one flat table: every query column except the XML "Ticket" column keeps its type, and
    ''' every XML child element name found in any ticket becomes an extra String column. Only
    ''' tickets with no order ID are copied in.
    ''' </summary>
    Private Function LoadTickets(ds As TORTERIODataSource) As DataTable

        Dim dt As New DataTable

        Dim dtTickets2 As DataTable = Nothing
        ' New Guid throws FormatException for non-GUID text. This call is outside the per-ticket
        ' Try, so the exception leaves Execute.
        If TypeUID <> String.Empty Then
            ' With a type filter, only tickets in status "Neu" or "Bearbeitet" are loaded.
            Dim listStatus = New List(Of String)() From {"Neu", "Bearbeitet"}
            dtTickets2 = FMTicketLayer.GetTicketsQuery_WithStatusFilter(ds, New Guid(TypeUID), Nothing, Nothing, listStatus, Nothing, False, 1)
        Else
            dtTickets2 = FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, 0)
        End If

        Dim listToAdd As New List(Of String)

        ' listToAdd records which columns come straight from the query, so the fill loop can tell
        ' them apart from XML-derived columns.
        For Each col As DataColumn In dtTickets2.Columns
            If col.ColumnName <> "Ticket" Then
                dt.Columns.Add(col.ColumnName, col.DataType)
                listToAdd.Add(col.ColumnName)
            End If
        Next

        ' The first pass collects the union of element names across all tickets. A ticket missing
        ' an element another ticket has gets String.Empty in that column. An element named like a
        ' query column reuses the query column.
        For Each ticket In dtTickets2.Rows
            Dim xeTicket As XElement = XElement.Parse(ticket("Ticket"))
            For Each el As XElement In xeTicket.Elements
                If Not dt.Columns.Contains(el.Name.LocalName) Then
                    dt.Columns.Add(el.Name.LocalName)
                End If
            Next
        Next

        For Each ticket In dtTickets2.Rows
            ' A ticket with AT_ID 57 is skipped. A ticket with DBNull or 0 is taken.
            If IsDBNull(ticket("AT_ID")) OrElse ticket("AT_ID") = 0 Then 'only tickets that are not in use (no ATV_ID yet or ID 0)
                Dim r As DataRow = dt.NewRow
                Dim xeTicket As XElement = XElement.Parse(ticket("Ticket"))
                For Each col As DataColumn In dt.Columns
                    If listToAdd.Contains(col.ColumnName) Then
                        r(col.ColumnName) = ticket(col.ColumnName)
                    Else
                        ' Element matches by name with no namespace and takes only the first
                        ' element of that name.
                        r(col.ColumnName) = If(xeTicket.Element(col.ColumnName) IsNot Nothing, xeTicket.Element(col.ColumnName).Value, String.Empty)
                    End If
                Next
                dt.Rows.Add(r)
            End If
        Next

        ' Marks all rows Unchanged, so later edits in Execute show as modifications on these rows.
        dt.AcceptChanges()
        Return dt
    End Function

End Class

''' <summary>
''' Single-ticket form of the batch activity. It takes the ticket by TicketID and only if its type
''' is listed in DirectTypeIDs. It also fills Anlage and assigns HID, but it does not call
''' PMClient.AbortEvent.
''' </summary>
<Serializable()>
Public Class AuftragFromTicketing_Single
    Inherits Activity

    ''' <summary>
    ''' Free-form list of allowed type keys. Commas, semicolons, pipes, spaces, braces, tabs and
    ''' line breaks all separate entries, so "{12; 15}" yields "12" and "15".
    ''' </summary>
    Public Shared DirectTypeIDsProperty As DependencyProperty = DependencyProperty.Register("DirectTypeIDs", GetType(System.String), GetType(AuftragFromTicketing_Single))

    ''' <summary>
    ''' Held as text and converted with CInt in LoadTicket, which throws for non-numeric input
    ''' outside the Try.
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(System.String), GetType(AuftragFromTicketing_Single))

    ''' <summary>
    ''' Defaults to 1 and is written into the order's Bereich column.
    ''' </summary>
    Public Shared AtvBereichIdProperty As DependencyProperty = DependencyProperty.Register("AtvBereichId", GetType(Int32), GetType(AuftragFromTicketing_Single), New PropertyMetadata(1))

    ' Now the item that lets you hook into the System Log
    <NonSerialized()>
    Friend Log As log4net.ILog

    ' Now the property wrappers
    Public Property DirectTypeIDs As String
        Get
            Return CStr(Me.GetValue(DirectTypeIDsProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(DirectTypeIDsProperty, value)
        End Set
    End Property

    Public Property TicketID As String
        Get
            Return CStr(Me.GetValue(TicketIDProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(TicketIDProperty, value)
        End Set
    End Property

    Public Property AtvBereichId As Integer
        Get
            Return CInt(Me.GetValue(AtvBereichIdProperty))
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(AtvBereichIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same creation steps as the batch activity, applied to at most one ticket. The logger is
    ''' requested under the batch class's type, so its entries appear under that name.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' first make sure we have a DefaultConfigurationService
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))


        ' now make sure the service allows us to access the configuration file
        If Not (configService Is Nothing) Then
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")


            ' Get the Logger
            Log = log4net.LogManager.GetLogger(GetType(AuftragFromTicketing))

            '1. Ticket laden
            Dim dtTicket As DataRow = LoadTicket(ds)

            ' Nothing covers a missing ticket, a type not in DirectTypeIDs, and a ticket that
            ' already has an order.
            If dtTicket IsNot Nothing Then

                '2. Auftrag erzeugen
                Dim dtAuftrag As DataTable = ds.RunQuery("select top 0 * from ATV_Auftrag")
                dtAuftrag.Columns("StatusNum").DefaultValue = 10
                dtAuftrag.Columns("StatusBem").DefaultValue = "Offen"
                dtAuftrag.Columns("ParentID").DefaultValue = System.DBNull.Value
                dtAuftrag.Columns("IsPos").DefaultValue = False
                dtAuftrag.Columns("Kategorie").DefaultValue = 0
                dtAuftrag.Columns.Add("Jahr")
                dtAuftrag.Columns.Add("Nummer")
                dtAuftrag.Columns.Add("ClosedState")

                ' A single Try covers creation, HID assignment, ticket update and document
                ' attachment. Any failure marks the ticket as an error.
                Try
                    Dim newNr As String = FMAuftragsverwaltung.NextAuftragsNr(ds)

                    Dim ar As DataRow = dtAuftrag.NewRow()
                    ar("Auftragsnummer") = newNr
                    ar("Jahr") = Left(newNr, 4)
                    ar("Nummer") = Right(newNr, 6)
                    ar("Kurztitel") = dtTicket("NAME").ToString & " " & dtTicket("ID").ToString
                    Dim strKat As String = ""
                    Dim strSofort As String = ""
                    If dtTicket.Table.Columns.Contains("kat") Then strKat = dtTicket("kat").ToString
                    If dtTicket.Table.Columns.Contains("sofortmassnahme") Then strSofort = dtTicket("sofortmassnahme").ToString
                    ar("Langtitel") = (If(strKat <> String.Empty, strKat, String.Empty) & If(strKat <> String.Empty AndAlso strSofort <> String.Empty, " - ", String.Empty) & If(strSofort <> String.Empty, strSofort, String.Empty))
                    ar("Bemerkung") = dtTicket("beschr").ToString
                    ar("StatusNum") = 10
                    ar("StatusBem") = "Ticketing"

                    Dim gendate As Date
                    ' Unlike the batch version, the value is turned into a string first, so an
                    ' empty or DBNull cell is skipped before parsing.
                    If dtTicket.Table.Columns.Contains("gendate") AndAlso dtTicket("gendate").ToString <> String.Empty AndAlso Date.TryParse(dtTicket("gendate").ToString, gendate) Then
                        ar("gendat") = gendate
                    End If
                    If dtTicket.Table.Columns.Contains("antragnr") Then ar("Antragnr") = dtTicket("antragnr").ToString

                    ' Dienststelle is written only when oekurz is non-empty. Otherwise the order
                    ' keeps the column's schema default.
                    If dtTicket.Table.Columns.Contains("oekurz") AndAlso dtTicket("oekurz").ToString <> String.Empty Then ar("Dienststelle") = If(dtTicket("oekurz").ToString <> String.Empty, dtTicket("oekurz").ToString, String.Empty)
                    If dtTicket.Table.Columns.Contains("kostenstelle") Then ar("Kostenstelle") = If(dtTicket("kostenstelle").ToString <> String.Empty, dtTicket("kostenstelle").ToString, String.Empty)

                    ar("Standort") = If(dtTicket.Table.Columns.Contains("raum") AndAlso dtTicket("raum").ToString <> String.Empty, dtTicket("raum").ToString, If(dtTicket("ObjID").ToString <> String.Empty, dtTicket("ObjID").ToString, If(dtTicket("LiegID").ToString <> String.Empty, dtTicket("LiegID").ToString, String.Empty)))
                    ar("Beginndatum") = Now()

                    If dtTicket.Table.Columns.Contains("bearb") Then ar("Bearbeiter") = dtTicket("bearb")
                    ar("Auftraggeber") = FMCommon.GetPNRbyUID(ds, dtTicket("CRUID"))

                    'GenTyp auf ATV=1 setzen, damit der Auftrag in der Übersicht angezeigt werden kann
                    ar("GenTyp") = If(dtTicket.Table.Columns.Contains("gentyp"), If(dtTicket("gentyp").ToString <> String.Empty, dtTicket("gentyp").ToString, "1"), "1")

                    ' strKat is empty when the kat column is missing, so the lookup runs only for
                    ' a named category.
                    If strKat <> String.Empty Then
                        Dim dvKat As DataView = FMAuftragsverwaltung.GetKategorien(ds).DefaultView
                        dvKat.RowFilter = "Kategorie='" & strKat.Replace("'", "''") & "'"
                        If dvKat.Count > 0 Then
                            ar("Kategorie") = dvKat(0)("ID")
                        End If
                    End If
                    'default Bereich 1
                    ar("Bereich") = AtvBereichId

                    ' The HID_Text value fills Anlage on the order row before saving.
                    If dtTicket.Table.Columns.Contains("HID_Text") Then
                        ar("Anlage") = dtTicket.Item("HID_Text").ToString
                    End If

                    Dim newActionId As Integer = FMAuftragsverwaltung.SaveAuftrag(ds, ar, 0)

                    ' Runs after SaveAuftrag because it needs the new order ID.
                    If dtTicket.Table.Columns.Contains("HID") Then FMAuftragsverwaltung.AssignHID(ds, newActionId, dtTicket.Item("HID").ToString, "", "")

                    dtTicket("Status") = "Auftrag erstellt"
                    dtTicket("AT_ID") = newActionId
                    dtTicket("Editable") = False

                    '3 Ticket mit ID des erzeugten Auftrags speichern
                    FMTicketLayer.SaveTicket(ds, dtTicket, 0)

                    ' Initializes the shared PropertyService once per process with fixed paths and
                    ' profile name, before AddDocsToAuftrag runs. Later runs skip this.
                    If Not PropertyService.Initialized Then
                        PropertyService.InitializeService("\", "\", "RKVView")
                        PropertyService.Load()
                    End If

                    FMTicketLayer.AddDocsToAuftrag(ds, dtTicket("ID"), newActionId)

                Catch ex As Exception
                    ' Same error handling as the batch activity: the ticket is locked with an
                    ' error status and saved.
                    Log.Error(ex.ToString, ex)
                    dtTicket("Status") = "!!!Fehler!!!"
                    dtTicket("Editable") = False
                    FMTicketLayer.SaveTicket(ds, dtTicket, 0)
                End Try

            End If

        End If


        Return ActivityExecutionStatus.Closed

    End Function

    ''' <summary>
    ''' Returns the ticket as a flattened row, or Nothing if the ID does not return exactly one row,
    ''' the type is not listed, or an order ID is already set.
    ''' </summary>
    Private Function LoadTicket(ds As TORTERIODataSource) As DataRow

        Dim dt As New DataTable
        ' Zero rows or more than one row both lead to Nothing.
        Dim dtTickets2 As DataTable = FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, CInt(TicketID))
        If dtTickets2.Rows.Count = 1 Then

            Dim ticket = dtTickets2.Rows(0)

            ' The type check splits the DirectTypeIDs text into single entries and needs an
            ' exact match: "12" does not match inside "5,112". TYPE_UID is used when that
            ' column exists, otherwise TYPE_ID.
            Dim typeKey As String = If(ticket.Table.Columns.Contains("TYPE_UID"), ticket("TYPE_UID").ToString, ticket("TYPE_ID").ToString)
            ' The comparison is case-sensitive, so a TYPE_UID GUID written in a different letter
            ' case does not match.
            If DirectTypeIDs.Split(New Char() {","c, ";"c, "|"c, " "c, "{"c, "}"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Contains(typeKey) Then

                Dim listToAdd As New List(Of String)

                For Each col As DataColumn In dtTickets2.Columns
                    If col.ColumnName <> "Ticket" Then
                        dt.Columns.Add(col.ColumnName, col.DataType)
                        listToAdd.Add(col.ColumnName)
                    End If
                Next

                ' With a single ticket, the XML columns come from this ticket's elements alone.
                Dim xeTicket As XElement = XElement.Parse(ticket("Ticket"))
                For Each el As XElement In xeTicket.Elements
                    If Not dt.Columns.Contains(el.Name.LocalName) Then
                        dt.Columns.Add(el.Name.LocalName)
                    End If
                Next

                If IsDBNull(ticket("AT_ID")) OrElse ticket("AT_ID") = 0 Then 'only tickets that are not in use (no ATV_ID yet or ID 0)
                    Dim r As DataRow = dt.NewRow
                    xeTicket = XElement.Parse(ticket("Ticket"))
                    For Each col As DataColumn In dt.Columns
                        If listToAdd.Contains(col.ColumnName) Then
                            r(col.ColumnName) = ticket(col.ColumnName)
                        Else
                            r(col.ColumnName) = If(xeTicket.Element(col.ColumnName) IsNot Nothing, xeTicket.Element(col.ColumnName).Value, String.Empty)
                        End If
                    Next
                    dt.Rows.Add(r)
                End If

                dt.AcceptChanges()
                ' The returned row stays attached to dt, so Execute's changes and SaveTicket work
                ' on this flattened row.
                Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
            End If

        End If
        Return Nothing

    End Function

End Class

''' <summary>
''' Reads the StatusNum of the order given by ID into the Status property for use by later workflow
''' steps.
''' </summary>
<Serializable()>
Public Class CheckAuftragStatus
    Inherits Activity

    ' Create the dependency properties, they are how properties
    ' of the item are exposed in the Visual Designer
    Public Shared IDProperty As DependencyProperty = DependencyProperty.Register("ID", GetType(System.Int32), GetType(CheckAuftragStatus))

    ' Now the property wrappers
    Public Property ID As Integer
        Get
            Return CType(Me.GetValue(IDProperty), System.Int32)
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(IDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ReadOnly only affects the designer's property grid. Execute still sets the value.
    ''' </summary>
    Public Shared StatusProperty As DependencyProperty = DependencyProperty.Register("Status", GetType(System.String), GetType(CheckAuftragStatus))

    <[ReadOnly](True)>
    Public Property Status As String
        Get
            Return CType(Me.GetValue(StatusProperty), System.String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(StatusProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' first make sure we have a DefaultConfigurationService
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        ' now make sure the service allows us to access the configuration file
        If Not (configService Is Nothing) Then

            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            ' When no order is found, Status keeps whatever value it had before.
            Dim dr As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(ds, ID)

            If dr IsNot Nothing Then
                ' StatusNum 10 becomes "10". CStr on a DBNull StatusNum throws
                ' InvalidCastException.
                Status = CStr(dr("StatusNum"))
            End If


        End If

        ' Closed is returned whether or not an order was found.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
