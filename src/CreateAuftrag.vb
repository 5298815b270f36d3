' Workflow activity that creates an order row in the data source supplied by the
' DefaultConfigurationService and, optionally, a first position under it. Execute reads the bound
' dependency properties, keeps only the first semicolon-separated name of Auftraggeber and at most
' five names of Bearbeiter, then fills and saves the row. When AssignValue is set, the order is
' saved only if none is yet assigned to that value, and it is then linked through Assign. After a
' save, the new id goes to ID, a ticket is attached when the workflow parameter is an EmailAnswer,
' and a position row is saved when InsertPos is true.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

''' <summary>
''' Log is marked NonSerialized, so it does not survive serialization, which is why Execute fetches
''' the logger again on every run.
''' </summary>
<Serializable()>
Public Class CreateAuftrag
    Inherits System.Workflow.ComponentModel.Activity

    ' 27.08.2014 Add: Bereich
    ' 21.01.2014 assign Tickets, Docs to new order 
    ' 27.11.2013 rename to CreateAuftrag (PMAufnahmeCompleted)
    ' 21.10.2013 Bearbeiter und Auftraggeber darf nur aus maximal 5 Namen bestehen
    '            weitere, angehangene Eingaben werden ignoriert
    ' 10.10.2013 Bugfix, es wurden in abhängigen Feldern Leerwerte nicht berücksichtigt
    ' 09.10.2013 Add Firma, FirmaAnsprechId, FirmaPostId
    '            InsertPos and PosTitel.


#Region "Properties"

    ''' <summary>
    ''' Only calls the base constructor; every input arrives through the dependency properties
    ''' registered below.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Kurztitel für einen Beancstandungstext
    ''' </summary>
    Public Property Kurztitel() As System.String
        Get
            Return CStr(MyBase.GetValue(KurztitelProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(KurztitelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to an empty string, unlike Auftraggeber and Bearbeiter, whose default is a single
    ''' space.
    ''' </summary>
    Public Shared KurztitelProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Kurztitel", GetType(System.String), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata(""))


    Public Property Auftraggeber() As System.String
        Get
            Return CStr(MyBase.GetValue(AuftraggeberProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(AuftraggeberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to a single space; Execute also turns an empty value into a space and keeps only
    ''' the text before the first semicolon.
    ''' </summary>
    Public Shared AuftraggeberProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Auftraggeber", GetType(System.String), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata(" "))

    Public Property Bearbeiter() As System.String
        Get
            Return CStr(MyBase.GetValue(BearbeiterProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(BearbeiterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Semicolon-separated list of names, of which Execute keeps at most the first five.
    ''' </summary>
    Public Shared BearbeiterProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Bearbeiter", GetType(System.String), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata(" "))

    Public Property Bemerkung() As System.String
        Get
            Return CStr(MyBase.GetValue(BemerkungProperty))
        End Get
        Set(ByVal value As System.String)
            MyBase.SetValue(BemerkungProperty, value)
        End Set
    End Property

    Public Shared BemerkungProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Bemerkung", GetType(System.String), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata(""))

    ''' <summary>
    ''' Output only: Execute writes the id returned by SaveAuftrag here and leaves it untouched when
    ''' no order is saved.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    Public Property [ID]() As System.Int32
        Get
            Return CInt(MyBase.GetValue(IDProperty))
        End Get
        Set(ByVal value As System.Int32)
            MyBase.SetValue(IDProperty, value)
        End Set
    End Property

    Public Shared IDProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("ID", GetType(System.Int32), GetType(CreateAuftrag))

    Public Property InsertPos As Boolean
        Get
            ' CBool turns an unset value into False, so no position is created unless this is set
            ' explicitly.
            Return CBool(MyBase.GetValue(InsertPosProperty))
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(InsertPosProperty, value)
        End Set
    End Property

    Public Shared InsertPosProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("InsertPos", GetType(Boolean), GetType(CreateAuftrag))


    ''' <summary>
    ''' Used only as the Kurztitel of the position row, and only when InsertPos is true.
    ''' </summary>
    Public Property PosTitel As String
        Get
            Return CStr(MyBase.GetValue(PosTitelProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(PosTitelProperty, value)
        End Set
    End Property

    Public Shared PosTitelProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("PosTitel", GetType(String), GetType(CreateAuftrag))

    ''' <summary>
    ''' Kept as text and converted by FMCommon.FromX14Date for both the order row and the position
    ''' row.
    ''' </summary>
    Public Property Beginndatum() As String
        Get
            Return CStr(MyBase.GetValue(BeginndatumProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BeginndatumProperty, value)
        End Set
    End Property

    Public Shared BeginndatumProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Beginndatum", GetType(String), GetType(CreateAuftrag))

    Public Property Langtitel() As String
        Get
            Return CStr(MyBase.GetValue(LangtitelProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(LangtitelProperty, value)
        End Set
    End Property

    Public Shared LangtitelProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Langtitel", GetType(String), GetType(CreateAuftrag))

    ''' <summary>
    ''' An empty or Nothing value is written as DBNull in both the order and the position.
    ''' </summary>
    Public Property Standort() As String
        Get
            Return CStr(MyBase.GetValue(StandortProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(StandortProperty, value)
        End Set
    End Property

    Public Shared StandortProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Standort", GetType(String), GetType(CreateAuftrag))

    ''' <summary>
    ''' Passed to Assign and quoted in the warning logged when an order already exists for
    ''' AssignValue.
    ''' </summary>
    Public Property AssignID() As String
        Get
            Return CStr(MyBase.GetValue(AssignIDProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AssignIDProperty, value)
        End Set
    End Property

    Public Shared AssignIDProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AssignID", GetType(String), GetType(CreateAuftrag))

    Public Property AssignIDType() As String
        Get
            Return CStr(MyBase.GetValue(AssignIDTypeProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AssignIDTypeProperty, value)
        End Set
    End Property

    Public Shared AssignIDTypeProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AssignIDType", GetType(String), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata("HID"))

    Public Property AssignKey() As String
        Get
            Return CStr(MyBase.GetValue(AssignKeyProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AssignKeyProperty, value)
        End Set
    End Property

    Public Shared AssignKeyProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AssignKey", GetType(String), GetType(CreateAuftrag))

    ''' <summary>
    ''' Must be empty or integer text: Execute calls CInt on any non-empty value, which throws
    ''' otherwise, both for the lookup of an existing order and for Assign.
    ''' </summary>
    Public Property AssignValue() As String
        Get
            Return CStr(MyBase.GetValue(AssignValueProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AssignValueProperty, value)
        End Set
    End Property

    Public Shared AssignValueProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("AssignValue", GetType(String), GetType(CreateAuftrag))

    ''' <summary>
    ''' Only Nothing becomes DBNull when written; an empty string is stored as is, unlike Standort.
    ''' </summary>
    Public Property Kategorie() As String
        Get
            Return CStr(MyBase.GetValue(KategorieProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(KategorieProperty, value)
        End Set
    End Property

    Public Shared KategorieProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Kategorie", GetType(String), GetType(CreateAuftrag))


    ''' <summary>
    ''' Held as Object and passed through FMCommon.CorrektIntegerNullToDBNull before being written,
    ''' the same way as FirmaAnsprechId and FirmaPostId.
    ''' </summary>
    Public Property Firma As Object
        Get
            Return MyBase.GetValue(FirmaProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(FirmaProperty, value)
        End Set
    End Property

    Public Shared FirmaProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Firma", GetType(Object), GetType(CreateAuftrag))

    Public Property FirmaAnsprechId As Object
        Get
            Return MyBase.GetValue(FirmaAnsprechIdProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(FirmaAnsprechIdProperty, value)
        End Set
    End Property

    Public Shared FirmaAnsprechIdProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("FirmaAnsprechId", GetType(Object), GetType(CreateAuftrag))

    Public Property FirmaPostId As Object
        Get
            Return MyBase.GetValue(FirmaPostIdProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(FirmaPostIdProperty, value)
        End Set
    End Property

    Public Shared FirmaPostIdProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("FirmaPostId", GetType(Object), GetType(CreateAuftrag))

    ''' <summary>
    ''' Written only to the order row; the position does not receive it.
    ''' </summary>
    Public Property Anlage() As String
        Get
            Return CStr(MyBase.GetValue(AnlageProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AnlageProperty, value)
        End Set
    End Property

    Public Shared AnlageProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Anlage", GetType(String), GetType(CreateAuftrag))

    Public Property Bereich() As Integer
        Get
            ' CInt turns an unset value into 0, matching the registered default.
            Return CInt(MyBase.GetValue(BereichProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(BereichProperty, value)
        End Set
    End Property

    Public Shared BereichProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("Bereich", GetType(Integer), GetType(CreateAuftrag), New System.Workflow.ComponentModel.PropertyMetadata(0))


    ''' <summary>
    ''' Nothing after the activity is deserialized; Execute assigns it before its first use.
    ''' </summary>
    <NonSerialized()>
    Friend Log As log4net.ILog

#End Region

    ''' <summary>
    ''' Runs synchronously with no exception handling, so failures from the data layer or from the
    ''' CInt conversions reach the workflow runtime.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim configService As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        ' Without the configuration service nothing is read or written and ID keeps its previous
        ' value.
        If configService IsNot Nothing Then
            ' Every read and save below goes through this one data source.
            Dim ds As TORTERIODataSource = configService.GetOrCreateDatasource("FM")

            Log = log4net.LogManager.GetLogger(GetType(CreateAuftrag))

            Dim dr As DataRow

            Dim data As Object = Nothing
            Dim tagData As Specialized.NameValueCollection = Nothing
            ' DirectCast throws if the workflow is not an IBaseWorkflowActivity; a Nothing result
            ' leaves data and tagData Nothing, which disables the ticket and WIMaintain steps.
            Dim wfact = DirectCast(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)

            ' ReloadEventParam runs first; the parameter and tag data read after it drive the
            ' ticket and position steps further down.
            If wfact IsNot Nothing Then
                ' Aktualisieren
                WorkflowHelper.ReloadEventParam(executionContext)

                ' Daten holen
                data = WorkflowHelper.GetParamFromWorkflow(wfact)
                ' TagData holen
                tagData = WorkflowHelper.GetTagDataFromWorkflow(wfact)
            End If

            Dim _Auftraggeber = Auftraggeber
            Dim _Bearbeiter = Bearbeiter

            ' VB string equality treats Nothing as empty, so both Nothing and "" become a single
            ' space; "A;B" is reduced to "A".
            If _Auftraggeber = String.Empty Then _Auftraggeber = " "
            If _Auftraggeber.Contains(";") Then
                _Auftraggeber = _Auftraggeber.Split(";"c)(0)
            End If

            If _Bearbeiter = String.Empty Then _Bearbeiter = " "
            If _Bearbeiter.Contains(";") Then
                ' Trace: "a;b;c;d;e;f;g" splits into 7 parts, the first five are joined as
                ' "a;b;c;d;e;" and the trailing semicolon is trimmed to give "a;b;c;d;e"; five or
                ' fewer names stay unchanged.
                If _Bearbeiter.Split(";"c).Count > 5 Then
                    Dim ua = _Bearbeiter.Split(";"c)
                    _Bearbeiter = ""
                    For i As Integer = 0 To 4
                        _Bearbeiter = _Bearbeiter & ua(i) & ";"
                    Next
                    ' TrimEnd removes every trailing semicolon, so with an empty fifth name,
                    ' "a;b;c;d;;f" becomes "a;b;c;d".
                    _Bearbeiter = _Bearbeiter.TrimEnd(";"c)
                End If
            End If

            ' Auftrag importieren
            dr = FMAuftragsverwaltung.GetNextAuftrag(ds)
            ' The row from GetNextAuftrag is filled completely before any save, with fixed values
            ' for a new top-level order: status 10, no status remark, no parent, IsPos False.
            dr("StatusNum") = 10
            dr("StatusBem") = DBNull.Value
            dr("ParentID") = DBNull.Value
            dr("IsPos") = False
            dr("Kurztitel") = Me.Kurztitel
            dr("Langtitel") = Me.Langtitel
            dr("Beginndatum") = FMCommon.FromX14Date(Me.Beginndatum)
            dr("Standort") = IIf(Me.Standort = String.Empty, DBNull.Value, Me.Standort)
            dr("Bemerkung") = Me.Bemerkung
            dr("Auftraggeber") = _Auftraggeber
            dr("Bearbeiter") = _Bearbeiter
            ' If() replaces only Nothing, so an empty Kategorie is stored as an empty string.
            dr("Kategorie") = If(Me.Kategorie, CObj(DBNull.Value))
            dr("Firma") = FMCommon.CorrektIntegerNullToDBNull(Firma)
            dr("FirmaAnsprechId") = FMCommon.CorrektIntegerNullToDBNull(FirmaAnsprechId)
            dr("FirmaPostId") = FMCommon.CorrektIntegerNullToDBNull(FirmaPostId)
            dr("Anlage") = Me.Anlage
            dr("Bereich") = Me.Bereich

            ' -1 means no order was saved; it gates the ticket and position steps.
            Dim ATID As Integer = -1

            ' A Nothing AssignValue also counts as empty here, so the order is saved without any
            ' assignment.
            If AssignValue <> String.Empty Then
                ' The order is created only when no order is assigned to this value yet, so
                ' repeated runs for the same value do not produce a second one.
                Dim dt = FMAuftragsverwaltung.GetAssignedAuftrag(ds, CInt(AssignValue))
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    ATID = FMAuftragsverwaltung.SaveAuftrag(ds, dr, 0)
                    ' Reads ID from the row after SaveAuftrag, so it relies on the save having set
                    ' the row's ID column.
                    FMAuftragsverwaltung.Assign(ds, CInt(dr("ID")), AssignID, AssignIDType, AssignKey, AssignValue)
                Else
                    ' Nothing is saved in this branch: ATID stays -1, ID is not set, and the
                    ' ticket and position steps are skipped.
                    Log.Warn("Zu dieser Wartung besteht bereits ein Auftrag:" & AssignID)
                End If
            Else
                ATID = FMAuftragsverwaltung.SaveAuftrag(ds, dr, 0)
            End If

            'Ticket zuordnen
            If ATID > -1 Then
                ID = ATID
                If data IsNot Nothing Then Log.Debug("Paramtype: " & data.GetType.Name)
                ' Only an EmailAnswer parameter links a ticket; its id comes from the "ticketid"
                ' tag, which must be integer text for CInt.
                If Not data Is Nothing AndAlso TypeOf data Is EmailAnswer Then
                    Log.Debug("TicketID: " & tagData("ticketid"))
                    Dim ticket As DataRow = FMTicketLayer.GetTicketByID(ds, CInt(tagData("ticketid")))
                    ' The ticket gets a new status, is pointed at the new order and is made
                    ' non-editable, and it is saved before its documents are attached to that
                    ' order.
                    ticket("Status") = "Auftrag erstellt"
                    ticket("AT_ID") = ATID
                    ticket("Editable") = False
                    FMTicketLayer.SaveTicket(ds, ticket, 0)

                    FMTicketLayer.AddDocsToAuftrag(ds, CInt(ticket("ID")), ATID)
                End If

                'Position erstellen?
                If InsertPos Then
                    ' The argument reads the order's ID before dr is replaced; the position copies
                    ' Beginndatum, Standort and the company fields, but not Langtitel, Bemerkung,
                    ' Auftraggeber, Bearbeiter, Anlage or Bereich.
                    dr = FMAuftragsverwaltung.GetNextPos(ds, CInt(dr("ID")))
                    dr("Kurztitel") = PosTitel
                    dr("Beginndatum") = FMCommon.FromX14Date(Me.Beginndatum)
                    dr("Standort") = IIf(Me.Standort = String.Empty, DBNull.Value, Me.Standort)
                    dr("Firma") = FMCommon.CorrektIntegerNullToDBNull(Firma)
                    dr("FirmaAnsprechId") = FMCommon.CorrektIntegerNullToDBNull(FirmaAnsprechId)
                    dr("FirmaPostId") = FMCommon.CorrektIntegerNullToDBNull(FirmaPostId)

                    'wenn Position aus Wartung erzeugt wird
                    If data IsNot Nothing AndAlso TypeOf data Is WIMaintain Then
                        dr("Kategorie") = FMAuftragsverwaltung.CheckPosKategorie(ds, CType(data, WIMaintain).DefinitionName)
                    End If

                    ' The id returned for the position is discarded, so ID keeps the order's id.
                    FMAuftragsverwaltung.SaveAuftrag(ds, dr, 0)
                End If
            End If
        End If

        ' Closed is returned on every path, so the activity never waits for external events.
        Return ActivityExecutionStatus.Closed
    End Function

End Class
