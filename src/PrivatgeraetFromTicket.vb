' Turns one ticket into a new private-device element. The workflow activity loads the ticket by
' TicketID, merges its XML payload into flat columns, and checks that the location, device kind
' and person columns are present. It then builds a parent HID from the ticket's location part and
' asks the object type for the next child HID using NewHIDExpression. It inserts the element and
' fills its detail row and its inspection data from ticket fields. When a room is given it adds an
' assignment of type AssignTypeUID, and last it writes status, lock flag and new HID back to the
' ticket.
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime.DesignTime
Imports System.Collections.Generic
Imports System.Workflow.ComponentModel.Serialization
Imports System.Xml.Serialization
Imports System.Windows.Forms.Design
Imports System.Drawing.Design
Imports System.Workflow.ComponentModel.Compiler
Imports log4net
Imports System.ComponentModel.Design
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports DOX.Framework.Core.ModuleLayers
Imports DOX.Framework.Core.ModuleLayers.WI
Imports RKVView.BLL
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.Xml.Linq
Imports DOX.Module.Fuhrpark

''' <summary>
''' Serializable so the workflow runtime can persist the activity; the logger field is excluded from
''' that and is fetched again inside Execute.
''' </summary>
<Serializable()> _
Public Class PrivatgeraetFromTicket
    Inherits Activity

#Region "Construction"
    ''' <summary>
    ''' Assigned only after the configuration service is found, so it stays Nothing when Execute
    ''' returns early or after the activity is reloaded.
    ''' </summary>
    <NonSerialized()> _
    Friend Log As ILog

#End Region

#Region "Dependency Properties "

    ''' <summary>
    ''' Registered as workflow dependency properties so the hosting workflow can set or bind them;
    ''' TicketID is later passed through CInt, which throws for text that is not an integer.
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(String), GetType(PrivatgeraetFromTicket))
    ''' <summary>
    ''' Parsed as a GUID both to look up the object type and as the type of the inserted element;
    ''' New Guid throws on a malformed value.
    ''' </summary>
    Public Shared GeraetTypeUIDProperty As DependencyProperty = DependencyProperty.Register("GeraetTypeUID", GetType(String), GetType(PrivatgeraetFromTicket))
    ''' <summary>
    ''' GUID string for the type of room assignment created when the ticket names a room.
    ''' </summary>
    Public Shared AssignTypeUIDProperty As DependencyProperty = DependencyProperty.Register("AssignTypeUID", GetType(String), GetType(PrivatgeraetFromTicket))
    Public Shared NewHIDExpressionProperty As DependencyProperty = DependencyProperty.Register("NewHIDExpression", GetType(String), GetType(PrivatgeraetFromTicket),
                                                                                               New PropertyMetadata("SQL: select isnull(max(torterio_dox.gethidpart(hid,torterio_dox.Getelementintend(hid),1)),'00000') from torterio_dox.PIDX where hid like @parenthid + '%' AND INTEND = @intend AND STATE <> 99"))


#End Region

#Region "Properties"

    ''' <summary>
    ''' The CLR properties only read and write the registered dependency values, so bindings and
    ''' direct assignment share one store.
    ''' </summary>
    Public Property TicketID() As String
        Get
            Return CStr(MyBase.GetValue(TicketIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(TicketIDProperty, value)
        End Set
    End Property
    Public Property GeraetTypeUID() As String
        Get
            Return CStr(MyBase.GetValue(GeraetTypeUIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(GeraetTypeUIDProperty, value)
        End Set
    End Property
    Public Property AssignTypeUID() As String
        Get
            Return CStr(MyBase.GetValue(AssignTypeUIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AssignTypeUIDProperty, value)
        End Set
    End Property
    Public Property NewHIDExpression() As String
        Get
            Return CStr(MyBase.GetValue(NewHIDExpressionProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(NewHIDExpressionProperty, value)
        End Set
    End Property

#End Region

#Region "Methods"


    ''' <summary>
    ''' Every call that does not throw returns Closed. It ends without any trace when there is no
    ''' configuration service, no single matching ticket, no anLiegID column or an empty anLiegID; a
    ''' missing art or anpnr column instead saves a warning status on the ticket.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configSvc As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If Not configSvc Is Nothing Then
#Region "init datasources"
            ' All reads and writes below go through this one data source.
            Dim ds As TORTERIODataSource = configSvc.GetOrCreateDatasource("FM")
#End Region
#Region "Logging"
            Log = LogManager.GetLogger(GetType(PrivatgeraetFromTicket))
#End Region
#Region "Ticket"

            ' Nothing comes back unless the query finds exactly one ticket, and then nothing
            ' further happens.
            Dim drTicket As DataRow = LoadTicket(ds)
            If Not drTicket Is Nothing Then

                ' The order of checks decides which message is saved: a missing art column reports
                ' the device kind even when anpnr is also missing.
                If drTicket.Table.Columns.Contains("anLiegID") Then
                    If drTicket.Table.Columns.Contains("art") Then
                        If drTicket.Table.Columns.Contains("anpnr") Then
                            If drTicket("anLiegID").ToString() <> String.Empty Then

                                Dim hid_part_loc As String = drTicket("anLiegID").ToString()
                                ' Several location parts are folded into one parent; e.g. anLiegID
                                ' 001118 becomes 001111, so the parent HID built next is
                                ' IGP-001111-PRIVAT. Any other value is used unchanged.
                                If {"001112", "001118", "001119"}.Contains(hid_part_loc) Then
                                    hid_part_loc = "001111" 'Gästehaus
                                ElseIf hid_part_loc = "001152" Or hid_part_loc = "001153" Then
                                    hid_part_loc = "001151" 'Alterssitz
                                End If

                                Dim parentStd As HID = New HID("IGP-" & hid_part_loc & "-PRIVAT")
                                Dim inf As New InfrastructureContainer()
                                ' The object type supplies the table name and the HID generator;
                                ' its NewHid is replaced with NewHIDExpression before GetNewHid is
                                ' called, and GetNewHid is the step that computes the child HID
                                ' under the parent.
                                Dim otPv As ObjectType = DataTypes.SelectObjectType(ds, inf, New Guid(GeraetTypeUID))
                                otPv.NewHid = NewHIDExpression
                                Dim newHidPv As String = otPv.GetNewHid(ds, parentStd.ToString())

                                Dim newHID As HID = New HID(newHidPv)

                                ' The element name is the device kind, compared
                                ' case-insensitively; for benutzerdefiniert the free-text kind is
                                ' used instead, e.g. art Benutzerdefiniert with benutzart Toaster
                                ' gives Toaster.
                                Dim art As String = ""
                                If drTicket("art").ToString().ToLower() <> "benutzerdefiniert" Then
                                    art = art & drTicket("art").ToString()
                                Else
                                    art = art & drTicket("benutzart").ToString()
                                End If
                                ' The ticket's creator ID is passed as the acting user to the
                                ' insert, update and assignment below; CInt throws if CRUID is
                                ' DBNull or not numeric.
                                Dim crId As Integer = CInt(drTicket("CRUID"))
                                DataElements.InsertElement(ds, newHID, New Guid(GeraetTypeUID), art, otPv.TableName, crId)

                                ' The element must exist before these lookups: it is read back by
                                ' its new HID to get the full data row that is filled and saved
                                ' below.
                                Dim pidxPv As PIDXEntry = DataElements.SelectElement(ds, newHID, "")
                                Dim drPv As DataRow = DataElements.SelectFullElement(ds, pidxPv)

                                If drTicket.Table.Columns.Contains("hersteller") Then
                                    drPv("EL_HERSTELLER") = drTicket("hersteller").ToString()
                                End If
                                If drTicket.Table.Columns.Contains("seriennummer") Then
                                    drPv("SERIALNR") = drTicket("seriennummer").ToString()
                                End If

                                ' anoekurz is preferred over oekurz; with neither column the name
                                ' ends in empty brackets, e.g. person P gives P ().
                                Dim oeKz As String = ""

                                If drTicket.Table.Columns.Contains("anoekurz") Then
                                    oeKz = drTicket("anoekurz").ToString()
                                ElseIf drTicket.Table.Columns.Contains("oekurz") Then
                                    oeKz = drTicket("oekurz").ToString()
                                End If

                                drPv("PERS_NAME") = drTicket("anperson").ToString() & " (" & oeKz & ")"
                                drPv("PERS_PNR") = drTicket("anpnr").ToString()
                                drPv("GE_STATE") = 120
                                ' Only these five kinds set a flag, and any other art value leaves
                                ' all ELART flags as loaded. The match is on lower-cased text, so
                                ' Radio and RADIO both set ELART_RADIO.
                                Select Case drTicket("art").ToString.ToLower
                                    Case "kaffeemaschine"
                                        drPv("ELART_KAFFEE") = True
                                    Case "wasserkocher"
                                        drPv("ELART_WASSERKOCHER") = True
                                    Case "kühlschrank"
                                        drPv("ELART_KUEHLSCHRANK") = True
                                    Case "radio"
                                        drPv("ELART_RADIO") = True
                                    Case "tischlampe"
                                        drPv("ELART_TISCHLAMPE") = True
                                    Case "benutzerdefiniert"
                                        drPv("ELART_BENUTZER") = True
                                        drPv("ELART_BENUTZER_TEXT") = drTicket("benutzart").ToString()
                                End Select

                                If drTicket.Table.Columns.Contains("anraum_Text") Then
                                    drPv("AORT_RAUM") = drTicket("anraum_Text").ToString()
                                End If
                                ' Approval is set only when the text is true in any casing; other
                                ' values leave GE_BEWILLIGT as loaded.
                                If drTicket.Table.Columns.Contains("bewilligt") Then
                                    If drTicket("bewilligt").ToString.ToLower = "true" Then
                                        drPv("GE_BEWILLIGT") = True
                                    End If
                                End If

                                ' Saves all changes to the element row in one call, before the
                                ' inspection data is written with the element's UID.
                                DataElements.UpdateDataElements(ds, inf, drPv.Table, False, crId)

                                ' Reuses the element's first inspection row if one exists,
                                ' otherwise fills a new row; the serial number goes to EL_FABNR
                                ' here and to SERIALNR on the element.
                                Dim dtGePruef As DataTable = DBlayerGEPruef.SelectGeElData(ds, drPv("UID"))
                                Dim drGePruef As DataRow
                                If dtGePruef.Rows.Count > 0 Then
                                    drGePruef = dtGePruef.Rows(0)
                                Else
                                    drGePruef = dtGePruef.NewRow
                                End If
                                If drTicket.Table.Columns.Contains("hersteller") Then
                                    drGePruef("EL_HERSTELLER") = drTicket("hersteller").ToString()
                                End If
                                If drTicket.Table.Columns.Contains("type") Then
                                    drGePruef("EL_TYPE") = drTicket("type").ToString()
                                End If
                                If drTicket.Table.Columns.Contains("eek") Then
                                    drGePruef("EL_ENERGIEEFFIZIENZKLASSE") = drTicket("eek").ToString()
                                End If
                                If drTicket.Table.Columns.Contains("seriennummer") Then
                                    drGePruef("EL_FABNR") = drTicket("seriennummer").ToString()
                                End If

                                If drGePruef IsNot Nothing Then
                                    ' Passing the element UID ties the inspection data to the
                                    ' element saved above.
                                    DBlayerGEPruef.InsertUpdateGePruefElData(ds, drGePruef, drPv("UID"), True, True)
                                End If

                                ' An assignment is only created when anraum holds a value; it
                                ' links the new HID to that value with AssignTypeUID.
                                If drTicket.Table.Columns.Contains("anraum") AndAlso drTicket("anraum").ToString() <> String.Empty Then
                                    'assign ist neu -> neu anlegen
                                    DataElements.InsertAssign(crId, ds, New Guid(AssignTypeUID), newHidPv, drTicket("anraum").ToString(), Nothing, Nothing)
                                End If
                                ' Only the status save is guarded: on an error there the ticket is
                                ' saved again with the error status and stays locked, while
                                ' exceptions in the steps above propagate out of Execute.
                                Try

                                    'Status
                                    drTicket("Status") = "Gerät angelegt"
                                    drTicket("Editable") = False
                                    ' Storing the new HID on the ticket links it to the created
                                    ' device.
                                    drTicket("HID") = newHidPv
                                    BLL.FMTicketLayer.SaveTicket(ds, drTicket, 0)

                                Catch z As Exception

                                    Log.Error(z.ToString(), z)
                                    drTicket("Status") = "!!!Fehler!!!"
                                    drTicket("Editable") = False
                                    BLL.FMTicketLayer.SaveTicket(ds, drTicket, 0)

                                End Try
                            End If
                        Else
                            ' Both warning branches also set Editable to False before saving the
                            ' ticket.
                            Log.Warn("Keine Person angegeben!")
                            drTicket("Status") = "!!!Keine Person angegeben!!!"
                            drTicket("Editable") = False
                            BLL.FMTicketLayer.SaveTicket(ds, drTicket, 0)

                        End If
                    Else
                        Log.Warn("Keine Geräteart angegeben!")
                        drTicket("Status") = "!!!Keine Geräteart angegeben!!!"
                        drTicket("Editable") = False
                        BLL.FMTicketLayer.SaveTicket(ds, drTicket, 0)


                    End If
                End If
            End If
#End Region
        End If


        Return ActivityExecutionStatus.Closed
    End Function


    ''' <summary>
    ''' Flattens one ticket. Database columns other than Ticket are copied with their types, and
    ''' each direct child element of the Ticket XML becomes a string column holding the element's
    ''' text. A database column wins when an XML element has the same name, and an element absent
    ''' from the XML gives an empty string; e.g. a child art with text Radio yields column art with
    ''' Radio.
    ''' </summary>
    Private Function LoadTicket(ByVal ds As TORTERIODataSource) As DataRow

        Dim dtRet As New DataTable
        ' Filters by ticket number only; zero or several rows return Nothing.
        Dim dt As DataTable = BLL.FMTicketLayer.GetTicketsQuery(ds, Guid.Empty, Nothing, Nothing, CInt(TicketID))

        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            Dim type As String = If(dr.Table.Columns.Contains("TYPE_UID"), dr("TYPE_UID").ToString(), dr("TYPE_ID").ToString())

            Dim colNames As New List(Of String)

            For Each col As DataColumn In dt.Columns
                If col.ColumnName <> "Ticket" Then
                    dtRet.Columns.Add(col.ColumnName, col.DataType)
                    colNames.Add(col.ColumnName)
                End If
            Next

            ' Parse throws if the Ticket column holds no well-formed XML.
            Dim xParentElement As XElement = XElement.Parse(CStr(dr("Ticket")))
            For Each xChild As XElement In xParentElement.Elements
                If Not dtRet.Columns.Contains(xChild.Name.LocalName) Then
                    dtRet.Columns.Add(xChild.Name.LocalName)
                End If
            Next

            Dim drRet As DataRow = dtRet.NewRow

            xParentElement = XElement.Parse(CStr(dr("Ticket")))
            For Each column As DataColumn In dtRet.Columns
                If colNames.Contains(column.ColumnName) Then
                    drRet(column.ColumnName) = dr(column.ColumnName)
                Else
                    drRet(column.ColumnName) = If(xParentElement.Element(column.ColumnName) IsNot Nothing, xParentElement.Element(column.ColumnName).Value, String.Empty)
                End If
            Next
            dtRet.Rows.Add(drRet)
            ' AcceptChanges marks the row Unchanged, so only the edits made in Execute show as row
            ' changes.
            dtRet.AcceptChanges()
            Return If(dtRet.Rows.Count > 0, dtRet.Rows(0), Nothing)
        End If
        Return Nothing
    End Function


#End Region

End Class
