Imports System.Workflow.ComponentModel

Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.ComponentModel.Design
Imports System.Collections.Specialized
Imports System.Globalization

Imports RKVView.BLL
Imports TORTERIO.NET
Imports TORTERIO.NET.POP3
Imports TORTERIO.XMLStructure

''' <summary>
''' Turns a room-request ticket into a booking entry. Execute loads the ticket XML by TicketID and
''' fills the workflow's tag data with recipients, a resource list and request details. It then
''' makes sure a group row and an item row exist for the location and the room. Finally it inserts a
''' booking point for the requested time span. The "send" tag is set to False first and to True only
''' at the end, so it stays False when the ticket has no room text or no parsable date.
''' </summary>
<Serializable>
Public Class Raumanforderung
    Inherits System.Workflow.ComponentModel.Activity

    ''' <summary>
    ''' Registered as a dependency property so the ticket ID is stored through the activity's
    ''' property system.
    ''' </summary>
    Public Shared TicketIDProperty As DependencyProperty = DependencyProperty.Register("TicketID", GetType(System.String), GetType(Raumanforderung))

    Public Property TicketID() As String
        Get
            Return CType(MyBase.GetValue(Raumanforderung.TicketIDProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Raumanforderung.TicketIDProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Both fields are excluded from serialization and are set again on each Execute.
    ''' </summary>
    <System.NonSerializedAttribute()>
    Private m_Param As TORTERIO.BLL.Auftrag
    <System.NonSerializedAttribute()>
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim DCS As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If DCS IsNot Nothing Then
            Dim DS As TORTERIO.XMLStructure.TORTERIODataSource = DCS.GetOrCreateDatasource("FM")

            Dim workflow = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            If workflow IsNot Nothing Then
                'Workflow wurde noch nicht ausgeführt also initialisieren
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = CType(WorkflowHelper.GetParamFromWorkflow(workflow), TORTERIO.BLL.Auftrag)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(workflow)
            End If
            ' Ensures there is a collection to write to when no workflow was found or it supplied
            ' no tag data.
            If m_TagData Is Nothing Then
                m_TagData = New NameValueCollection()
            End If

            m_TagData.Item("send") = "False"

            ' TicketID must be numeric, because CInt throws otherwise; the ticket's "Ticket" field
            ' holds the XML that is parsed here.
            Dim x As XElement = XElement.Parse(CStr(TORTERIO.BLL.FMTicketLayer.GetTicketByID(DS, CInt(TicketID)).Item("Ticket")))

            Dim raumtext As String = ""
            If (x.Element("raum_Text") IsNot Nothing) Then
                raumtext = CStr(x.Element("raum_Text").Value)
            End If

            ' A request without a room ends here with "send" still False.
            If raumtext = String.Empty Then
                Return ActivityExecutionStatus.Closed
            End If

            Dim datum As DateTime = DateTime.MinValue

            If (DateTime.TryParse(x.Element("datum").Value, datum) = False) Then
                Return ActivityExecutionStatus.Closed
            End If

            ' CBool accepts "True"/"False" text; other content, or a missing element, throws.
            Dim beamer As Boolean = CBool(x.Element("beamer").Value)
            Dim flipchart As Boolean = CBool(x.Element("flipchart").Value)
            Dim netzwerk As Boolean = CBool(x.Element("netzwerk").Value)
            Dim catering As Boolean = CBool(x.Element("catering").Value)

            Dim emailadresse As String = "raumverwaltung@firma.example;"
            Dim ressourcen As String = ""

            ' Example: with beamer and netzwerk set, ressourcen becomes "Beamer, Netzwerk, " and
            ' the trim below turns it into "Beamer, Netzwerk".
            If (beamer Or flipchart) Then
                If beamer Then
                    ressourcen += "Beamer, "
                End If
                If flipchart Then
                    ressourcen += "Flipchart, "
                End If
            End If

            If netzwerk Then
                emailadresse += "haustechnik@firma.example;"
                ressourcen += "Netzwerk, "
            End If

            If catering Then
                emailadresse += "catering@firma.example"
                ressourcen += "Catering"
            End If

            ' Drops the trailing separator that is left when catering is not requested.
            emailadresse = emailadresse.Trim(";"c)
            ressourcen = ressourcen.Trim(" "c, ","c)

            m_TagData.Item("emails") = emailadresse
            m_TagData.Item("ressourcen") = ressourcen
            m_TagData.Item("teilnehmer") = x.Element("teilnehmer").Value
            m_TagData.Item("anmerkung") = x.Element("anmerkung").Value
            Dim von = x.Element("von").Value
            Dim bis = x.Element("bis").Value
            m_TagData.Item("von") = von
            m_TagData.Item("bis") = bis
            m_TagData.Item("datum") = datum.ToString("dd.MM.yyyy")
            m_TagData.Item("raum") = raumtext
            ' The XElement-to-String conversion yields Nothing for a missing element, whereas
            ' .Value above would throw.
            m_TagData.Item("kostenstelle") = CStr(x.Element("kostenstelle_Text"))
            m_TagData.Item("person") = CStr(x.Element("person"))
            m_TagData.Item("mail") = CStr(x.Element("email"))
            m_TagData.Item("tel") = CStr(x.Element("tel"))


            ' If "von" is not in H:mm form, vondt keeps the default DateTime; for example, "9:30"
            ' gives the request day at 09:30.
            Dim vondt As New DateTime()
            Dim vonzeit As DateTime
            If DateTime.TryParseExact(von, "H:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, vonzeit) Then
                vondt = datum.Date.Add(vonzeit.TimeOfDay)
            End If

            Dim bisdt As New DateTime()
            Dim biszeit As DateTime
            If DateTime.TryParseExact(bis, "H:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, biszeit) Then
                bisdt = datum.Date.Add(biszeit.TimeOfDay)
            End If

            Dim name As String = x.Element("LiegID_Text").Value + " - " + x.Element("ObjID_Text").Value
            ' Single quotes are doubled because the name is embedded in an SQL string literal.
            Dim nameSql As String = name.Replace("'", "''")
            Dim sSQL As String = "SELECT Count(AutoId) FROM T_TP_OGROUP WHERE OgrpName='" + nameSql + "'"

            ' Lookup-or-insert: the row is created only when the count is 0, and its AutoId is
            ' read back by name afterwards.
            If DS.GetValue(sSQL) = 0 Then
                sSQL = "INSERT INTO T_TP_OGROUP (OgrpName) VALUES ('" + nameSql + "')"
                DS.ExcecuteNonQuery(sSQL)
            End If

            Dim ogroupid As Integer = CInt(DS.GetValue("SELECT AutoId FROM T_TP_OGROUP WHERE OgrpName='" + nameSql + "'"))

            Dim raumtextSql As String = raumtext.Replace("'", "''")
            sSQL = "SELECT Count(AutoID) FROM T_TP_ITEMS WHERE ItemName='" + raumtextSql + "'"

            If DS.GetValue(sSQL) = 0 Then
                ' A new room item is created with type 1, user 0 and price 0.
                sSQL = "INSERT INTO T_TP_ITEMS (OgroupID,ItemName,ItemTyp,CHUID,CHDAT,CRUID,CRDAT,preis) VALUES (" + CStr(ogroupid) + ",'" + raumtextSql + "',1,0,GetDate(),0,GetDate(),0)"
                DS.ExcecuteNonQuery(sSQL)
            End If

            Dim itemid As Integer = CInt(DS.GetValue("SELECT AutoID FROM T_TP_ITEMS WHERE ItemName='" + raumtextSql + "'"))

            ' The booking uses parameters; the duration is fixed at one day and the status at 0.
            sSQL = "INSERT INTO T_TP_ITEMS_POINTS (ItemRefID,PointName,StartTime,EndTime,DauerTage,Bemerkung,CHUID,CHDAT,CRUID,CRDAT,Preis,PersAnzahl,PersAnzahlErw,PersAnzahlKinder,Sonstiges,Verpflegung,Status)" & vbNewLine
            sSQL += "VALUES (@itemid,@name,@start,@end,1,@bem,@uid,GETDATE(),@uid,GETDATE(),0,1,'1',1,'1','1',0)"

            Dim Params As New List(Of System.Data.Common.DbParameter)
            Params.Add(DS.GetNewParameter("@itemid", itemid))
            Params.Add(DS.GetNewParameter("@name", raumtext))
            Params.Add(DS.GetNewParameter("@start", vondt))
            Params.Add(DS.GetNewParameter("@end", bisdt))
            Params.Add(DS.GetNewParameter("@bem", x.Element("anmerkung").Value))
            Params.Add(DS.GetNewParameter("@uid", 0))

            DS.ExcecuteNonQuery(sSQL, Params.ToArray)

        End If

        ' Reached after the booking insert, or when no configuration service was found.
        If m_TagData IsNot Nothing Then
            m_TagData.Item("send") = "True"
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
