' Builds the data for an approval or rejection notice about a private electrical device, and sets
' the device's ticket to a matching external status. Execute reads a Boolean decision and a
' tag-data NameValueCollection from the hosting workflow. It loads the device element named by the
' workflow's event sender id, then writes device type, owner, department, location, subject and
' HTML body text into that collection under fixed keys. LoadTicket reads the workflow through
' m_ExecutionContext, so Execute must assign that field before calling it.
Imports System.Text
Imports System.Data
Imports System.Web.Mail
Imports System.Workflow.ComponentModel
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure
Imports PM.ClientInterface

''' <summary>
''' Genehmigung privates Elektrogerät
''' </summary>
<Serializable()> _
Public Class Geraetepruefung
    Inherits Activity

    ''' <summary>
    ''' Assigned anew on each Execute call and not serialized, so it is never persisted with the
    ''' activity.
    ''' </summary>
    <NonSerialized()> Friend Log As log4net.ILog
    ''' <summary>
    ''' Kept so that LoadTicket, which receives only the data source, can resolve the hosting
    ''' workflow.
    ''' </summary>
    Dim m_ExecutionContext As ActivityExecutionContext
    ''' <summary>
    ''' The decision read from the workflow parameter: True approves the device, False rejects it.
    ''' </summary>
    <NonSerialized()> Dim m_Param As Boolean
    ''' <summary>
    ''' Collection returned by the workflow helper; Execute fills it with the keys used for the
    ''' notice.
    ''' </summary>
    <NonSerialized()> Dim m_TagData As Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Always returns Closed. Without a configuration service it does nothing. Exceptions inside
    ''' the Try are logged and not rethrown. LoadTicket runs before the Try, so its exceptions
    ''' propagate.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        m_ExecutionContext = executionContext
        Dim cs As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If cs IsNot Nothing Then
            ' Guarded by the Initialized flag, so the service is set up and loaded only once.
            If PropertyService.Initialized = False Then
                PropertyService.InitializeService("\", "\", "RKVView")
                PropertyService.Load()
            End If


            Dim ds As TORTERIODataSource = cs.GetOrCreateDatasource("FM")
            Log = log4net.LogManager.GetLogger(GetType(PrivatgeraetFromTicket))
            ' Loaded before any tag data is written; it is used only at the end to store the
            ' status.
            Dim tRow As System.Data.DataRow = LoadTicket(ds)

            Try
                Dim IBWF As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
                If Not IBWF Is Nothing Then
                    ' The event parameter is reloaded before it is read, so m_Param reflects the
                    ' current event.
                    Call WorkflowHelper.ReloadEventParam(executionContext)
                    m_Param = CType(WorkflowHelper.GetParamFromWorkflow(IBWF), Boolean)
                    m_TagData = WorkflowHelper.GetTagDataFromWorkflow(IBWF)
                End If

                Dim EntryData As PIDXEntry = DataElements.SelectElement(ds, New HID(IBWF.EventSenderId), "")
                Dim eldata As DataRow = DataElements.SelectFullElement(ds, EntryData)
                Dim ausgeschieden As String = ""
                ' The first set flag decides the type. If both the coffee and radio flags are set,
                ' the result is "Kaffeemaschine". If no flag is set, the value stays empty.
                If CBool(eldata.Item("ELART_KAFFEE")) Then
                    ausgeschieden = "Kaffeemaschine"
                ElseIf CBool(eldata.Item("ELART_WASSERKOCHER")) Then
                    ausgeschieden = "Wasserkocher"
                ElseIf CBool(eldata.Item("ELART_KUEHLSCHRANK")) Then
                    ausgeschieden = "Kühlschrank"
                ElseIf CBool(eldata.Item("ELART_RADIO")) Then
                    ausgeschieden = "Radio"
                ElseIf CBool(eldata.Item("ELART_TISCHLAMPE")) Then
                    ausgeschieden = "Tischlampe"
                ElseIf CBool(eldata.Item("ELART_BENUTZER")) Then
                    ausgeschieden = CStr(eldata.Item("ELART_BENUTZER_TEXT"))
                End If
                ' Stored as read, including any trailing semicolons; only the query copies below
                ' trim them.
                m_TagData("userpnr") = eldata.Item("PERS_PNR").ToString

                ' Trailing semicolons are trimmed and single quotes doubled before the number is
                ' embedded in the SQL. A person whose DSTNRZK is 'HSVW' yields no address, and a
                ' DBNull result is stored as an empty string.
                Dim email As Object = ds.GetValue("select 'dst-' + dstnrzk + '@dienststelle.example' FROM T_FMS_Person where PNR = '" & m_TagData("userpnr").TrimEnd(";"c).Replace("'", "''") & "' AND DSTNRZK <> 'HSVW'")
                If Not IsDBNull(email) Then
                    m_TagData("dstemail") = email.ToString
                Else
                    m_TagData("dstemail") = ""
                End If

                m_TagData("hid") = EntryData.HID.ToString
                m_TagData("nummer") = EntryData.HID.Part
                ' Stored as lowercase "true" or "false".
                m_TagData("freigegeben") = m_Param.ToString.ToLower

                Dim pnr As String = eldata.Item("PERS_PNR").ToString.TrimEnd(";"c)
                Dim tab As DataTable = BLL.FMPerson.GetPersonByPNR(ds, pnr)
                ' besitzer and abteilung are set only when the person lookup returns a row.
                If Not tab Is Nothing AndAlso tab.Rows.Count > 0 Then
                    Dim row As DataRow = tab.Rows(0)
                    m_TagData("besitzer") = row.Item("IDENT").ToString
                    m_TagData("abteilung") = row.Item("DSTNRZK").ToString
                End If

                m_TagData("geraet") = ausgeschieden

                ' Takes ID2 of an assignment whose ID1 is the device HID. The converter turns it
                ' into location text, with CRLF breaks joined by ", ": "A\r\nB" becomes "A, B".
                Dim raum As Object = ds.GetValue("SELECT ID2 FROM TORTERIO_DOX.PIDX_ASSIGNS WHERE ID1 = '" & EntryData.HID.ToString.Replace("'", "''") & "'")
                If Not IsDBNull(raum) Then
                    Dim conv As New BLL.RaumIDToStandortConverter
                    conv.Ds = ds
                    m_TagData("standort") = conv.Convert(raum.ToString, GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture).ToString.Replace(vbCrLf, ", ")
                Else
                    m_TagData("standort") = "kein Standort zugewiesen"
                End If

                ' The body text contains HTML bold tags. The rejection text quotes the
                ' GE_BETRIEB_GRUND value of the element.
                If m_Param Then
                    m_TagData("betreff") = "Genehmigung privates Elektrogerät"
                    m_TagData("beschr") = "Das von Ihnen zur Genehmigung gebrachte private Elektrogerät wurde überprüft und darf lt. AD 076 <b>""Verwendung von privaten Elektrogeräten""</b> in Betrieb genommen werden."
                Else
                    m_TagData("betreff") = "Ablehnung privates Elektrogerät"
                    m_TagData("beschr") = "Das von Ihnen zur Genehmigung gebrachte private Elektrogerät wurde überprüft und darf nicht verwendet werden. """ & eldata.Item("GE_BETRIEB_GRUND").ToString & """" & vbCrLf & "Das Gerät ist entsprechend der AD 076 <b>""Verwendung von privaten Elektrogeräten""</b> unverzüglich auf eigene Kosten von der Arbeitsstätte zu entfernen."
                End If

                ' The external status is saved only when a ticket was found for the event sender.
                If Not tRow Is Nothing Then
                    tRow("Status_Ext") = If(m_Param, "Gerät freigegeben", "Gerät abgelehnt")
                    BLL.FMTicketLayer.SaveTicket(ds, tRow, 0)
                End If

            Catch ex As Exception
                Call Log.Error(ex.ToString, ex)
            End Try
        End If

        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Flattens the ticket into one detached row: relational columns keep their types, and child
    ''' elements of the XML in the Ticket column become string columns.
    ''' </summary>
    Private Function LoadTicket(ByVal ds As TORTERIODataSource) As DataRow
        Dim tab As DataTable = New DataTable
        Dim IBWF As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(m_ExecutionContext), IBaseWorkflowActivity)
        Dim tr As DataRow = BLL.FMTicketLayer.GetTicketByHID(ds, IBWF.EventSenderId)
        If tr IsNot Nothing Then
            Dim tickettypeuid As String
            If tr.Table.Columns.Contains("TYPE_UID") = False Then
                tickettypeuid = tr.Item("TYPE_ID").ToString
            Else
                tickettypeuid = tr.Item("TYPE_UID").ToString
            End If

            Dim lst As List(Of String) = New List(Of String)
            ' lst records which columns come from the relational row, so the fill loop knows where
            ' to read each value.
            For Each col As DataColumn In tr.Table.Columns
                If col.ColumnName <> "Ticket" Then
                    tab.Columns.Add(col.ColumnName, col.DataType)
                    lst.Add(col.ColumnName)
                End If
            Next

            Dim doc As XElement = XElement.Parse(CStr(tr.Item("Ticket")))
            ' An element named like an existing column adds nothing, so relational values win.
            ' With columns ID and Ticket plus XML <Ticket><ID>9</ID><raum>5</raum></Ticket>, the
            ' row gets ID from the database and raum "5".
            For Each obj As XElement In doc.Elements
                If tab.Columns.Contains(obj.Name.LocalName) = False Then
                    tab.Columns.Add(obj.Name.LocalName)
                End If
            Next

            Dim row As DataRow = tab.NewRow()
            doc = XElement.Parse(CStr(tr.Item("Ticket")))
            For Each col As DataColumn In tab.Columns
                If lst.Contains(col.ColumnName) Then
                    row(col.ColumnName) = tr(col.ColumnName)
                Else
                    ' doc.Element returns the first element with the name; the empty string covers
                    ' a name that it cannot find.
                    row(col.ColumnName) = If(doc.Element(col.ColumnName) IsNot Nothing, doc.Element(col.ColumnName).Value, String.Empty)
                End If
            Next
            tab.Rows.Add(row)
            ' Leaves the row Unchanged, so its values count as the loaded state.
            tab.AcceptChanges()
            ' The table always holds exactly the one row added above.
            Return If(tab.Rows.Count > 0, tab.Rows(0), Nothing)
        Else
            Return Nothing
        End If
    End Function
End Class
