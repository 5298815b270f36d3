' Implements a workflow activity that loads one maintain instance and publishes what it derives in
' two ways: as dependency properties that later activities can bind to, and as string entries in
' the enclosing workflow's tag-data collection. Execute does all the work in one synchronous pass.
' It reads the instance row and its element, then builds titles, remark, category, responsible,
' surrogate and leader person numbers, company assignment, location and app space.
' ResponsibleType, LeiterType and AppSpaceID act as inputs and must be set before Execute runs.
' Every tag write goes through SetTagData, and GetMaintainResponsibleSurrogate resolves surrogates
' for the person who started the maintenance.
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports log4net
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports DOX.Framework.Core
Imports DOX.Framework.Core.ModuleLayers.WI
Imports PMRuntime.ClientInterface

''' <summary>
''' The class is serializable, but its three fields are marked NonSerialized, so they are not kept
''' with persisted workflow state and are assigned again inside Execute.
''' </summary>
<Serializable()> _
Public Class Wartung
    Inherits Activity
    ''' <summary>
    ''' Assigned only inside Execute when the configuration service is found, which is why the final
    ''' log call checks it for Nothing.
    ''' </summary>
    <NonSerialized()>
    Friend Log As ILog
    ''' <summary>
    ''' Parameter object of the enclosing workflow, cast to WIMaintain. It supplies ID, Comment,
    ''' AssignUid and the definition and element names used for titles and remark.
    ''' </summary>
    <NonSerialized()> _
    Private m_Param As WIMaintain
    ''' <summary>
    ''' Tag collection taken from the enclosing workflow. SetTagData writes into it, and while it is
    ''' Nothing every tag write is skipped.
    ''' </summary>
    <NonSerialized()>
    Private m_TagData As Specialized.NameValueCollection = Nothing

    ''' <summary>
    ''' Each registration backs the public property of the same name, storing its value in the
    ''' activity's dependency-property storage so it can be bound in a workflow definition.
    ''' </summary>
    Public Shared StatusProperty As DependencyProperty = DependencyProperty.Register("Status", GetType(System.String), GetType(Wartung))
    Public Shared AuftragKurztitelProperty As DependencyProperty = DependencyProperty.Register("AuftragKurztitel", GetType(System.String), GetType(Wartung))
    Public Shared AuftragLangtitelProperty As DependencyProperty = DependencyProperty.Register("AuftragLangtitel", GetType(System.String), GetType(Wartung))
    Public Shared AuftragBemerkungProperty As DependencyProperty = DependencyProperty.Register("AuftragBemerkung", GetType(System.String), GetType(Wartung))
    Public Shared ResponsibleProperty As DependencyProperty = DependencyProperty.Register("Responsible", GetType(System.String), GetType(Wartung))
    Public Shared PosTitelProperty As DependencyProperty = DependencyProperty.Register("PosTitel", GetType(System.String), GetType(Wartung))
    Public Shared StandortProperty As DependencyProperty = DependencyProperty.Register("Standort", GetType(System.String), GetType(Wartung))
    Public Shared HIDProperty As DependencyProperty = DependencyProperty.Register("HID", GetType(System.String), GetType(Wartung))
    ''' <summary>
    ''' The metadata gives AppSpaceID a default of 1 when nothing is bound, and that value is passed
    ''' to every surrogate lookup.
    ''' </summary>
    Public Shared AppSpaceIDProperty As DependencyProperty = DependencyProperty.Register("AppSpaceID", GetType(System.Int32), GetType(Wartung), New PropertyMetadata(CType(1, Integer)))
    Public Shared RootHIDAppSpaceUIDProperty As DependencyProperty = DependencyProperty.Register("RootHIDAppSpaceUID", GetType(System.String), GetType(Wartung))
    Public Shared StellvertreterProperty As DependencyProperty = DependencyProperty.Register("Stellvertreter", GetType(System.String), GetType(Wartung))
    Public Shared LeiterProperty As DependencyProperty = DependencyProperty.Register("Leiter", GetType(System.String), GetType(Wartung))
    ''' <summary>
    ''' ResponsibleType and LeiterType hold semicolon-separated integer type codes, for example
    ''' "1;3". Execute converts each entry with CInt, so a non-numeric entry throws.
    ''' </summary>
    Public Shared ResponsibleTypeProperty As DependencyProperty = DependencyProperty.Register("ResponsibleType", GetType(System.String), GetType(Wartung))
    Public Shared LeiterTypeProperty As DependencyProperty = DependencyProperty.Register("LeiterType", GetType(System.String), GetType(Wartung))
    Public Shared AuftragKategorieProperty As DependencyProperty = DependencyProperty.Register("AuftragKategorie", GetType(System.String), GetType(Wartung))
    Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(Specialized.NameValueCollection), GetType(Wartung))
    ''' <summary>
    ''' The three company properties are typed Object because they may hold DBNull when no company
    ''' is assigned.
    ''' </summary>
    Public Shared AuftragFirmaProperty As DependencyProperty = DependencyProperty.Register("AuftragFirma", GetType(Object), GetType(Wartung))
    Public Shared AuftragFirmaAnsprechIdProperty As DependencyProperty = DependencyProperty.Register("AuftragFirmaAnsprechId", GetType(Object), GetType(Wartung))
    Public Shared AuftragFirmaPostIdProperty As DependencyProperty = DependencyProperty.Register("AuftragFirmaPostId", GetType(Object), GetType(Wartung))
    Public Shared WINAMEProperty As DependencyProperty = DependencyProperty.Register("WINAME", GetType(System.String), GetType(Wartung))
    Public Shared WIDESCRIPTIONProperty As DependencyProperty = DependencyProperty.Register("WIDESCRIPTION", GetType(System.String), GetType(Wartung))
    Public Shared WICOMMENTProperty As DependencyProperty = DependencyProperty.Register("WICOMMENT", GetType(System.String), GetType(Wartung))
    Public Shared WICOMMENTDESCProperty As DependencyProperty = DependencyProperty.Register("WICOMMENTDESC", GetType(System.String), GetType(Wartung))

    ''' <summary>
    ''' ReadOnly(True) only affects design-time property editing and does not stop code from calling
    ''' the setter. The properties without it (AppSpaceID, ResponsibleType, LeiterType,
    ''' AuftragFirma) stay editable as inputs.
    ''' </summary>
    <[ReadOnly](True)> _
    Public Property Status() As String
        Get
            ' GetValue returns Object, and the implicit conversion to String relies on late-bound
            ' conversion being allowed.
            Return MyBase.GetValue(Wartung.StatusProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.StatusProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property AuftragKurztitel() As String
        Get
            Return MyBase.GetValue(Wartung.AuftragKurztitelProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.AuftragKurztitelProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property AuftragLangtitel() As String
        Get
            Return MyBase.GetValue(Wartung.AuftragLangtitelProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.AuftragLangtitelProperty, value)
        End Set
    End Property


    <[ReadOnly](True)> _
    Public Property AuftragBemerkung() As String
        Get
            Return MyBase.GetValue(Wartung.AuftragBemerkungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.AuftragBemerkungProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property Responsible() As String
        Get
            Return MyBase.GetValue(Wartung.ResponsibleProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.ResponsibleProperty, value)
        End Set
    End Property


    <[ReadOnly](True)> _
    Public Property PosTitel() As String
        Get
            Return MyBase.GetValue(Wartung.PosTitelProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.PosTitelProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property Standort() As String
        Get
            Return MyBase.GetValue(Wartung.StandortProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.StandortProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property HID() As String
        Get
            Return MyBase.GetValue(Wartung.HIDProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.HIDProperty, value)
        End Set
    End Property

    Public Property AppSpaceID() As Integer
        Get
            Return MyBase.GetValue(Wartung.AppSpaceIDProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(Wartung.AppSpaceIDProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property RootHIDAppSpaceUID() As String
        Get
            Return MyBase.GetValue(Wartung.RootHIDAppSpaceUIDProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.RootHIDAppSpaceUIDProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property Stellvertreter() As String
        Get
            Return MyBase.GetValue(Wartung.StellvertreterProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.StellvertreterProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property Leiter() As String
        Get
            Return MyBase.GetValue(Wartung.LeiterProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.LeiterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' An empty value skips the responsible and surrogate block in Execute and the lookup of the
    ''' starter's surrogate.
    ''' </summary>
    Public Property ResponsibleType() As String
        Get
            Return MyBase.GetValue(Wartung.ResponsibleTypeProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.ResponsibleTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' An empty value leaves Leiter and the "leiter" tag as an empty string.
    ''' </summary>
    Public Property LeiterType() As String
        Get
            Return MyBase.GetValue(Wartung.LeiterTypeProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.LeiterTypeProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property AuftragKategorie() As String
        Get
            Return MyBase.GetValue(Wartung.AuftragKategorieProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.AuftragKategorieProperty, value)
        End Set
    End Property

    Public Property AuftragFirma() As Object
        Get
            Return MyBase.GetValue(Wartung.AuftragFirmaProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(Wartung.AuftragFirmaProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property AuftragFirmaAnsprechId() As Object
        Get
            Return MyBase.GetValue(Wartung.AuftragFirmaAnsprechIdProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(Wartung.AuftragFirmaAnsprechIdProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property AuftragFirmaPostId() As Object
        Get
            Return MyBase.GetValue(Wartung.AuftragFirmaPostIdProperty)
        End Get
        Set(ByVal value As Object)
            MyBase.SetValue(Wartung.AuftragFirmaPostIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the merged columns of the element row and the maintain row, with each value converted
    ''' to its string form.
    ''' </summary>
    <[ReadOnly](True)> _
    Public Property Element() As Specialized.NameValueCollection
        Get
            Return MyBase.GetValue(Wartung.ElementProperty)
        End Get
        Set(ByVal value As Specialized.NameValueCollection)
            MyBase.SetValue(Wartung.ElementProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property WINAME() As String
        Get
            Return MyBase.GetValue(Wartung.WINAMEProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.WINAMEProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property WIDESCRIPTION() As String
        Get
            Return MyBase.GetValue(Wartung.WIDESCRIPTIONProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.WIDESCRIPTIONProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property WICOMMENT() As String
        Get
            Return MyBase.GetValue(Wartung.WICOMMENTProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.WICOMMENTProperty, value)
        End Set
    End Property

    <[ReadOnly](True)> _
    Public Property WICOMMENTDESC() As String
        Get
            Return MyBase.GetValue(Wartung.WICOMMENTDESCProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Wartung.WICOMMENTDESCProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs the whole lookup in order. The derived values feed later steps: HIDString drives the
    ''' element, responsible, company and location queries, and Responsible drives the surrogate
    ''' lookup. The activity always finishes with Closed.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        ' If the configuration service is unavailable, the entire body is skipped and the activity
        ' closes with every output left unchanged.
        Dim config As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If config IsNot Nothing Then
            Dim ds As TORTERIODataSource = config.GetOrCreateDatasource("FM")
            Log = LogManager.GetLogger(GetType(Wartung))
            Dim aw As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            ' m_Param and m_TagData are refreshed only when a workflow is found in the context.
            If aw IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = CType(WorkflowHelper.GetParamFromWorkflow(aw), WIMaintain)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(aw)
            End If

            ' Runs before the category mapping that GetATVKategorieFromMTTypeName performs further
            ' down.
            FMAuftragsverwaltung.CheckMTKategorien(ds)

            Log.Info("Begin checking Maintain")
            Dim drMaintain As DataRow = DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectMaintainInstance(ds, m_Param.ID)
            WINAME = drMaintain.Item("NAME").ToString
            WIDESCRIPTION = drMaintain.Item("DESCRIPTION").ToString
            WICOMMENT = drMaintain.Item("COMMENT").ToString
            ' Combines description and comment without repeating them. For example, "Filter" with
            ' an empty comment gives "Filter", "Filter" with "Filter" gives "Filter", and "Filter"
            ' with "check" gives "Filter check".
            If WIDESCRIPTION = String.Empty AndAlso WICOMMENT = String.Empty Then
                WICOMMENTDESC = String.Empty
            ElseIf WIDESCRIPTION = String.Empty Then
                WICOMMENTDESC = WICOMMENT
            ElseIf WICOMMENT = String.Empty Then
                WICOMMENTDESC = WIDESCRIPTION
            ElseIf WICOMMENT = WIDESCRIPTION Then
                WICOMMENTDESC = WICOMMENT
            Else
                WICOMMENTDESC = WIDESCRIPTION & " " & WICOMMENT
            End If
            SetTagData("commdesc", WICOMMENTDESC)

            Dim HIDString As String = drMaintain.Item("PIDX_HID").ToString
            Dim pidx As PIDXEntry = DataElements.SelectElement(ds, New DOX.Framework.Core.HID(HIDString), "")
            Dim drElement As DataRow = DataElements.SelectFullElement(ds, pidx)

            ' Element columns are added first, so when both rows have a column with the same name,
            ' the element row's value is kept. The Contains check is needed because
            ' NameValueCollection.Add on an existing key would append a second, comma-joined
            ' value.
            Element = New Specialized.NameValueCollection
            For Each col As DataColumn In drElement.Table.Columns
                If Not Element.AllKeys.Contains(col.ColumnName) Then
                    Element.Add(col.ColumnName, drElement.Item(col.ColumnName).ToString)
                End If
            Next

            For Each col As DataColumn In drMaintain.Table.Columns
                If Not Element.AllKeys.Contains(col.ColumnName) Then
                    Element.Add(col.ColumnName, drMaintain.Item(col.ColumnName).ToString)
                End If
            Next

            ' Reminder values may be DBNull, which SetTagData turns into an empty string.
            Dim remindpnr As Object = drMaintain.Item("INS_REMINDPNR")
            SetTagData("remindpnr", remindpnr)
            Dim remindmail As Object = drMaintain.Item("INS_REMINDMAIL")
            SetTagData("remindemail", remindmail)

            ' A missing comment is normalised to an empty string. The "comment" tag is written
            ' only in this case, so an existing comment tag is otherwise left as it is.
            If m_Param.Comment Is Nothing Then
                m_Param.Comment = ""
                SetTagData("comment", m_Param.Comment)
            End If

            ' The element type id is stored as a lower-case string.
            SetTagData("TYPE_UID", pidx.TypeId.ToString.ToLower)
            SetTagData("DEF_UID", drMaintain.Item("DEF_UID").ToString)

            AuftragKurztitel = "Anlagenwartung"

            Log.Info("Kurztitel: " & AuftragKurztitel)

            ' If the element data exposes a NAME_EXPR column, the long title is the type name
            ' followed by that expression. Otherwise it uses the element name from the parameter.
            Dim drElementInstance As DataRow = DataElements.SelectFullElement(ds, DataElements.SelectElement(ds, New DOX.Framework.Core.HID(HIDString), ""))

            If drElementInstance.Table.Columns.Contains("NAME_EXPR") Then
                AuftragLangtitel = m_Param.DefinitionTypeName & " " & drElementInstance.Item("NAME_EXPR")
            Else
                AuftragLangtitel = m_Param.DefinitionTypeName & " " + m_Param.ElementName
            End If


            Log.Info("Kategorie: " & m_Param.DefinitionTypeName)
            AuftragKategorie = FMAuftragsverwaltung.GetATVKategorieFromMTTypeName(ds, m_Param.DefinitionTypeName)
            Log.Info("Langtitel: " & AuftragLangtitel)

            ' For example, FullElementName "Pump 1", HID "A.B" and comment "leaks" give "Pump
            ' 1(A.B)", then a line break, then "leaks".
            AuftragBemerkung = m_Param.FullElementName & "(" & HIDString & ")" & vbNewLine & m_Param.Comment
            Log.Info("Bemerkung: " & AuftragBemerkung)

            HID = HIDString
            Log.Info("HID: " & HID)

            PosTitel = m_Param.DefinitionName
            Log.Info("PosTitel: " & PosTitel)

            Log.Info("MaintainInstance loaded")

            ' The same INS_STATE value goes both to the "status" tag, where DBNull becomes an
            ' empty string, and to the Status property.
            SetTagData("status", drMaintain.Item("INS_STATE"))
            Status = drMaintain.Item("INS_STATE")
            Log.Info("Status: " & Status)

            ' For each responsible type code, the person numbers assigned to this HID are
            ' appended, each followed by ";". For example, types "1;2" where type 1 yields 100 and
            ' 101 and type 2 yields nothing give "100;101;", which becomes "100;101" after the
            ' cleanup below.
            Dim sachbearbeiter As String = ""
            If ResponsibleType <> String.Empty Then
                Dim responsiblelist As String() = ResponsibleType.Split(";"c)
                For Each rtype As String In responsiblelist
                    Dim dt As DataTable = DataResponsibles.SelectElementResponsiblesTable(ds, HIDString, CInt(rtype))
                    If dt.Rows.Count > 0 Then
                        For Each dr As Object In dt.Rows
                            sachbearbeiter &= dr("PNR") & ";"
                        Next
                    End If
                Next
                ' A single Replace is not enough. ";;;" becomes ";;" after one pass because
                ' matches do not overlap, so the loop repeats until no double separator is left.
                Do While sachbearbeiter.Contains(";;")
                    sachbearbeiter = sachbearbeiter.Replace(";;", ";")
                Loop
                sachbearbeiter = sachbearbeiter.Trim(";"c, " "c)
                Responsible = sachbearbeiter
                SetTagData("sachbearbeiter", sachbearbeiter)
                Log.Info("Responsible: " & Responsible)

                ' Looks up surrogates with type 0 for each responsible person number. An empty
                ' Responsible still produces one lookup with an empty string.
                Dim stv As String = ""
                Dim rlist As String() = Responsible.Split(";"c)
                For Each r As String In rlist
                    Dim dt As DataTable = DataResponsibles.SelectResponsibleSurrogate(ds, r, 0, AppSpaceID)
                    If dt.Rows.Count > 0 Then
                        For Each dr As Object In dt.Rows
                            stv &= dr("RES_STV_PNR") & ";"
                        Next
                    End If
                Next
                ' The surrogate list is cleaned the same way as the responsible list, by stripping
                ' outer separators and spaces and collapsing repeated separators.
                stv = stv.Trim(";"c, " "c)
                Do While stv.Contains(";;")
                    stv = stv.Replace(";;", ";")
                Loop
                Stellvertreter = stv
                SetTagData("stellvertreter", stv)
                Log.Info("Stellvertreter: " & Stellvertreter)
            End If

            ' Follows the same pattern as the responsible list but uses LeiterType. Leiter and its
            ' tag are written even when no type is given, in which case they are empty.
            Dim leiterpnr As String = ""
            If LeiterType <> String.Empty Then
                Dim leiterlist As String() = LeiterType.Split(";"c)
                For Each ltype As String In leiterlist
                    Dim dt As DataTable = DataResponsibles.SelectElementResponsiblesTable(ds, HIDString, CInt(ltype))
                    If dt.Rows.Count > 0 Then
                        For Each dr As Object In dt.Rows
                            leiterpnr &= dr("PNR") & ";"
                        Next
                    End If
                Next
                Do While leiterpnr.Contains(";;")
                    leiterpnr = leiterpnr.Replace(";;", ";")
                Loop
                leiterpnr = leiterpnr.Trim(";"c, " "c)
            End If

            Leiter = leiterpnr
            SetTagData("leiter", leiterpnr)
            Log.Info("Leiter: " & Leiter)

            ' Company data is read only when the parameter carries a non-empty assignment id. Any
            ' failure is logged and not rethrown, so properties set before the failure keep their
            ' values.
            Try
                If m_Param.AssignUid <> Guid.Empty Then
                    Dim auftragfirmaname As String = ""
                    AuftragFirma = FMCommon.CorrektIntegerNullToDBNull(DBLayerWI.SelectErweiterteZuweisung(ds, m_Param.AssignUid, HIDString, "Firma"))
                    AuftragFirmaAnsprechId = FMCommon.CorrektIntegerNullToDBNull(DBLayerWI.SelectErweiterteZuweisung(ds, m_Param.AssignUid, HIDString, "FirmaAnsprId"))
                    AuftragFirmaPostId = FMCommon.CorrektIntegerNullToDBNull(DBLayerWI.SelectErweiterteZuweisung(ds, m_Param.AssignUid, HIDString, "FirmaPostId"))
                    ' The company name is looked up only for a non-DBNull company id. Otherwise
                    ' the "firma" tag is written as an empty string.
                    If Not IsDBNull(AuftragFirma) Then
                        auftragfirmaname = FMFirmen.SelectFirma(ds, CInt(AuftragFirma))("Firma")
                    End If
                    SetTagData("firma", auftragfirmaname)
                    Log.Info("Firma: " & auftragfirmaname)
                End If
            Catch ex As Exception
                Log.Error(ex.Message, ex)
            End Try

            ' Resolves the location through fallbacks, where the first non-empty result wins: the
            ' HID2ROOM assignment, then HID2ROOM2, then a pattern found in the HID, then the
            ' lookup by HID. Single quotes in the HID are doubled to keep the SQL literal intact,
            ' and only the first returned row is used.
            Dim roomAssignId As Guid = DataElements.SelectAssignID(ds, "HID2ROOM")
            Standort = String.Empty

            If roomAssignId <> Guid.Empty Then
                Dim dt As DataTable = ds.RunQuery(DOX.Framework.Core.Data.PrepareSql("SELECT ID2 FROM @schema.PIDX_ASSIGNS WHERE ID1='" + HIDString.Replace("'", "''") + "' AND XID='" + roomAssignId.ToString + "'"))
                If dt.Rows.Count > 0 Then
                    Standort = CStr(dt.Rows(0).Item("ID2"))
                End If
            End If


            If Standort = String.Empty Then
                roomAssignId = DataElements.SelectAssignID(ds, "HID2ROOM2")
                If roomAssignId <> Guid.Empty Then
                    Dim dt As DataTable = ds.RunQuery(DOX.Framework.Core.Data.PrepareSql("SELECT ID2 FROM @schema.PIDX_ASSIGNS WHERE ID1='" + HIDString.Replace("'", "''") + "' AND XID='" + roomAssignId.ToString + "'"))
                    If dt.Rows.Count > 0 Then
                        Standort = CStr(dt.Rows(0).Item("ID2"))
                    End If
                End If
            End If

            ' The lookarounds allow zero hyphens and so always succeed, which means the pattern
            ' matches the first "six digits, hyphen, three digits" anywhere in the HID. For
            ' example, "X-123456-789-Y" yields "123456-789".
            If Standort = String.Empty Then
                ' Standort aus der HID ermitteln
                Dim regex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(?<=[-]*)[0-9]{6}-[0-9]{3}(?=[-]*)")
                Dim match As System.Text.RegularExpressions.Match = regex.Match(HID)
                If match.Success Then
                    Standort = match.Value
                End If
            End If

            If Standort = String.Empty Then
                ' Converts the HID string to the framework HID type for the last fallback lookup.
                Standort = DataElements.SelectRKVIDByHID(ds, CType(HID, DOX.Framework.Core.HID), True, "")
            End If


            ' Uses prefixes of the location: the first 6 characters for one lookup and the first
            ' 10 for the other. For "123456-789", these are "123456" and the full value. Left
            ' returns the whole string when it is shorter. Errors are only logged.
            If Standort <> String.Empty Then
                Try
                    SetTagData("lieg", FMLiegenschaftsLayer.GetLiegDaten(ds, Left(Standort, 6), False, False))
                    SetTagData("obj", FMObjektLayer.GetObjektDaten(ds, Left(Standort, 10), False))
                Catch ex As Exception
                    Log.Error(ex.Message, ex)
                End Try
            End If

            ' CRUID is converted to an integer to look up the starter's person number. Its
            ' surrogate is resolved only when that number and ResponsibleType are both non-empty.
            Dim maintainstarterpnr As String = FMCommon.GetPNRbyUID(ds, CInt(drMaintain.Item("CRUID")))
            SetTagData("maintainstarterpnr", maintainstarterpnr)

            Log.Info("Wartungsstarter: " & maintainstarterpnr)

            If maintainstarterpnr <> String.Empty AndAlso ResponsibleType <> String.Empty Then
                Dim maintainstarterstv As String = GetMaintainResponsibleSurrogate(ds, maintainstarterpnr)
                SetTagData("maintainstarterstv", maintainstarterstv)
                Log.Info("Stellvertreter des Wartungsstarters: " & maintainstarterstv)
            End If
            ' Takes part 0 of the HID as the root and looks up the app space assigned to it. A
            ' non-empty result is stored in upper case.
            Dim rootHid As String = DOX.Framework.Core.HID.GetHIDPart(HIDString, 0)
            Dim appspaceuid As String = DataSec.SelectAssignedAppSpaceByRootHID(ds, rootHid)

            RootHIDAppSpaceUID = If(appspaceuid <> String.Empty, appspaceuid.ToUpper, String.Empty)
            Log.Info("RootHIDAppSpaceUID: " & RootHIDAppSpaceUID)

        End If
        ' Log can still be Nothing here when the configuration service was missing, hence the
        ' check.
        If Log IsNot Nothing Then Log.Info("Standort: " & Standort)
        ' All work is done synchronously, so the activity reports Closed right away.
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' Writes one tag value. DBNull becomes an empty string and the value is converted with CStr.
    ''' An existing key has its value replaced rather than appended by Add, and nothing happens
    ''' while m_TagData is Nothing.
    ''' </summary>
    Private Sub SetTagData(ByVal key As String, ByVal value As Object)
        Dim valueToSet As Object = If(IsDBNull(value), "", value)
        If m_TagData IsNot Nothing Then
            If m_TagData.AllKeys.Contains(key) Then
                m_TagData.Item(key) = CStr(valueToSet)
            Else
                m_TagData.Add(key, CStr(valueToSet))
            End If
        End If
    End Sub

    ''' <summary>
    ''' For every person number in responsiblePNR and every type code in ResponsibleType, collects
    ''' the surrogate person numbers for AppSpaceID. For example, "7" with types "1;2" makes two
    ''' lookups. Empty type entries are dropped here before the CInt conversion.
    ''' </summary>
    Private Function GetMaintainResponsibleSurrogate(ds As TORTERIODataSource, responsiblePNR As String) As String
        Dim stv As String = ""
        Dim rlist As String() = responsiblePNR.Split(";"c)
        For Each r As String In rlist

            Dim responsiblelist As String() = ResponsibleType.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            For Each rtype As String In responsiblelist
                Dim dt As DataTable = DataResponsibles.SelectResponsibleSurrogate(ds, r, CInt(rtype), AppSpaceID)
                If dt.Rows.Count > 0 Then
                    For Each dr As Object In dt.Rows
                        stv &= dr("RES_STV_PNR") & ";"
                    Next
                End If
            Next
        Next
        ' Strips outer separators and collapses repeated ones, so "5;;6;" becomes "5;6".
        stv = stv.Trim(";"c, " "c)
        Do While stv.Contains(";;")
            stv = stv.Replace(";;", ";")
        Loop
        Return stv
    End Function
End Class
