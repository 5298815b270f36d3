' Applies the changes requested in a ticket to the device element named in its "geraet" field.
' LoadTicket fetches the ticket by the TicketID property and merges its relational columns with
' the child elements of its XML into one row. Execute copies a new owner, room text or retirement
' onto the element and saves it. It then replaces the room assignment of the type given by
' AssignTypeUID and marks the ticket as changed and no longer editable. TicketID must hold an
' integer and AssignTypeUID a GUID string before the activity runs.
Imports DOX.Framework.Core
Imports DOX.Framework.Core.ModuleLayers
Imports System.Data
Imports System.Web.Mail
Imports System.Linq
Imports System.Web
Imports System.Workflow.ComponentModel

Imports TORTERIO.XMLStructure
Imports PM.ClientInterface
Imports DOX.Framework.Core.ModuleLayers.WI
Imports TORTERIO.BLL

<Serializable()> _
Public Class PrivatgeraetAenderungFromTicket
    Inherits Activity

    <NonSerialized()> Friend Log As log4net.ILog

    ''' <summary>
    ''' Id des Auslösenden Tickets
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(String), GetType(PrivatgeraetAenderungFromTicket))

    Public Property TicketID() As String
        Get
            Return CStr(GetValue(TicketIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TicketIDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Parsed as a Guid only when the ticket names a new room.
    ''' </summary>
    Public Shared AssignTypeUIDProperty As DependencyProperty = DependencyProperty.Register("AssignTypeUID", GetType(String), GetType(PrivatgeraetAenderungFromTicket))

    Public Property AssignTypeUID() As String
        Get
            Return CStr(GetValue(AssignTypeUIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(AssignTypeUIDProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Returns Closed in every completed path. It does nothing when there is no configuration
    ''' service, no single matching ticket, or an empty geraet value.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cs IsNot Nothing Then
            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(PrivatgeraetAenderungFromTicket))
            Dim tRow As System.Data.DataRow = LoadTicket(ds)
            If tRow IsNot Nothing AndAlso tRow("geraet").ToString <> String.Empty Then

                Dim EntryData As PIDXEntry = DataElements.SelectElement(ds, New HID(tRow.Item("geraet").ToString), "")
                Dim eldata As DataRow = DataElements.SelectFullElement(ds, EntryData)

#Region "Mitarbeiter"
                ' The owner text is "name (unit)", with anoekurz preferred over oekurz. With
                ' anperson "N" and anoekurz "A1" it is "N (A1)"; if neither unit column exists it
                ' is "N ()".
                If tRow.Table.Columns.Contains("anperson") AndAlso tRow("anperson").ToString() <> String.Empty Then
                    Dim udata As String = ""
                    If tRow.Table.Columns.Contains("anoekurz") Then
                        udata = tRow.Item("anoekurz").ToString
                    ElseIf tRow.Table.Columns.Contains("oekurz") Then
                        udata = tRow.Item("oekurz").ToString
                    End If
                    eldata("PERS_NAME") = tRow("anperson").ToString() & " (" & udata & ")"
                    eldata("PERS_PNR") = tRow("anpnr").ToString()
                End If
#End Region

#Region "Standort"
                ' Only the displayed room text on the element changes here; the assignment is
                ' replaced further below.
                If tRow.Table.Columns.Contains("anraum_Text") AndAlso tRow("anraum_Text").ToString() <> String.Empty Then
                    eldata("AORT_RAUM") = tRow("anraum_Text").ToString()
                End If
#End Region

#Region "Ausgeschieden"
                ' XML-derived columns hold text, so the value such as "True" is compared with True
                ' by late-bound conversion.
                If tRow.Table.Columns.Contains("ausgeschieden") AndAlso tRow("ausgeschieden").ToString() <> String.Empty AndAlso tRow("ausgeschieden") = True Then
                    ' Every maintenance instance returned for the device in the User state is
                    ' aborted by its INS_ID.
                    Dim dt As DataTable = DBLayerWI.SelectMaintainInstances(ds, tRow("geraet").ToString, Guid.Empty, MTStates.User, False, True, False)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Call DBLayerWI.AbortMaintainInstance(ds, CInt(dr.Item("INS_ID")))
                        Next
                    End If
                    ' A retired device is marked Deleted, gets today's removal date, and has both
                    ' operating flags cleared.
                    eldata("STATE") = PIDXEntryState.Deleted
                    eldata("GE_AUSDAT") = FMCommon.ToX14DateNulled(Now)
                    eldata("GE_BETRIEB_JA") = False
                    eldata("GE_BETRIEB_NEIN") = False
                End If
#End Region

                ' The ticket creator's id is the user recorded for all writes below.
                Dim uid As Integer = CInt(tRow("CRUID"))
                Dim ic As New InfrastructureContainer()
                ' Saves the whole table behind eldata, so the owner, room and retirement edits
                ' above persist in one call.
                Call DataElements.UpdateDataElements(ds, ic, eldata.Table, False, uid)

                ' Assignments of this type on Side1 of the device are deleted before the new one
                ' is inserted, so the new room replaces the old ones.
                If tRow.Table.Columns.Contains("anraum") AndAlso tRow("anraum").ToString() <> String.Empty Then
                    Call DataElements.DeleteAssigns(ds, New Guid(AssignTypeUID), tRow("geraet").ToString, DataElements.Side.Side1, uid)
                    Call DataElements.InsertAssign(uid, ds, New Guid(AssignTypeUID), tRow("geraet").ToString, tRow("anraum").ToString, Nothing, Nothing)
                End If

                ' If the first save throws, the error is logged and the ticket is saved again with
                ' an error status. A failure in that second save propagates.
                Try
                    tRow("Status") = "Gerät geändert"
                    tRow("Editable") = False
                    BLL.FMTicketLayer.SaveTicket(ds, tRow, 0)
                Catch ex As Exception
                    Call Log.Error(ex.ToString, ex)
                    tRow("Status") = "!!!Fehler!!!"
                    tRow("Editable") = False
                    BLL.FMTicketLayer.SaveTicket(ds, tRow, 0)
                End Try
            End If
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Same flattening as for the event ticket, but the ticket is chosen by TicketID and exactly
    ''' one result row is required; zero or several rows give Nothing.
    ''' </summary>
    Private Function LoadTicket(ByVal ds As TORTERIODataSource) As DataRow
        Dim dt As DataTable = New DataTable
        Dim ticket As DataTable = BLL.FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, CType(TicketID, Integer))
        If ticket.Rows.Count = 1 Then
            Dim tr As DataRow = ticket.Rows(0)

            Dim tickettypeuid As String
            If tr.Table.Columns.Contains("TYPE_UID") = False Then
                tickettypeuid = tr.Item("TYPE_ID").ToString
            Else
                tickettypeuid = tr.Item("TYPE_UID").ToString
            End If

            Dim lst As List(Of String) = New List(Of String)
            For Each col As DataColumn In ticket.Columns
                If col.ColumnName <> "Ticket" Then
                    dt.Columns.Add(col.ColumnName, col.DataType)
                    lst.Add(col.ColumnName)
                End If
            Next

            ' Relational columns win over XML elements of the same name, and each XML element
            ' becomes a string column.
            Dim doc As XElement = XElement.Parse(CStr(tr.Item("Ticket")))
            For Each obj As XElement In doc.Elements
                If dt.Columns.Contains(obj.Name.LocalName) = False Then
                    dt.Columns.Add(obj.Name.LocalName)
                End If
            Next

            Dim row As DataRow = dt.NewRow()
            doc = XElement.Parse(CStr(tr.Item("Ticket")))
            For Each col As DataColumn In dt.Columns
                If lst.Contains(col.ColumnName) Then
                    row(col.ColumnName) = tr(col.ColumnName)
                Else
                    ' doc.Element returns the first element with the name; the empty string covers
                    ' a name that it cannot find.
                    row(col.ColumnName) = If(doc.Element(col.ColumnName) IsNot Nothing, doc.Element(col.ColumnName).Value, String.Empty)
                End If
            Next
            dt.Rows.Add(row)
            dt.AcceptChanges()
            ' The table always holds the single row added above, so it is returned.
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        Else
            Return Nothing
        End If
    End Function
End Class
