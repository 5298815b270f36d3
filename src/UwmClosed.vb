' Workflow activity that reports whether the item named by the workflow's Termin parameter is
' closed and, while it is open, gathers mail addresses of people who have not yet acknowledged it.
' Execute pulls the Termin and the tag collection from the running workflow and asks FMCommon for
' the item state. It writes the results to the output properties and into the tag collection under
' ItemState and umsetzung. Art selects between the catalogue path (Katalog, the default) and any
' other value, which first requires UwmRRItemActive and UwmRRItemFreigegeben to pass. A missing
' configuration service or Termin ends the activity without setting any output.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.BLL
Imports System.Collections.Specialized
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.BLL.PM
Imports TORTERIO.XMLStructure

<Serializable()> _
Public Class UwmClosed
    Inherits Activity
    ''' <summary>
    ''' Execute reads the item id from the Termin parameter (t.ZuID), not from this property.
    ''' </summary>
    Public Shared ZuIdProperty As DependencyProperty = DependencyProperty.Register("ZuId", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' Defaults to Katalog; any other value takes the second branch in Execute.
    ''' </summary>
    Public Shared ArtProperty As DependencyProperty = DependencyProperty.Register("Art", GetType(System.String), GetType(UwmClosed), New PropertyMetadata("Katalog"))
    ''' <summary>
    ''' Output set to Closed or Open by Execute; stays empty when Execute returns early.
    ''' </summary>
    Public Shared ItemClosedProperty As DependencyProperty = DependencyProperty.Register("ItemClosed", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' The email outputs keep their previous values, empty by default, when the item is closed or
    ''' inactive, since only the open paths assign them.
    ''' </summary>
    Public Shared BearbeiterEmailsProperty As DependencyProperty = DependencyProperty.Register("BearbeiterEmails", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))
    Public Shared VerantwortEmailsProperty As DependencyProperty = DependencyProperty.Register("VerantwortEmails", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))
    Public Shared VerwalterEmailsProperty As DependencyProperty = DependencyProperty.Register("VerwalterEmails", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))
    Public Shared PostEmailsProperty As DependencyProperty = DependencyProperty.Register("PostEmails", GetType(System.String), GetType(UwmClosed), New PropertyMetadata(String.Empty))

    Public Property ZuId() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(ZuIdProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ZuIdProperty, value)
        End Set
    End Property
    Public Property Art() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(ArtProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ArtProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property ItemClosed() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(ItemClosedProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(ItemClosedProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property BearbeiterEmails() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(BearbeiterEmailsProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BearbeiterEmailsProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property VerantwortEmails() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(VerantwortEmailsProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(VerantwortEmailsProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property PostEmails() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(PostEmailsProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(PostEmailsProperty, value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    Public Property VerwalterEmails() As String
        Get
            Return System.Convert.ToString(MyBase.GetValue(PostEmailsProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(PostEmailsProperty, value)
        End Set
    End Property


    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        Dim t As Termin = Nothing
        Dim CollToReturn As NameValueCollection = Nothing
        Dim configservice As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(UwmClosed))
        If Not configservice Is Nothing Then
            ' When the workflow cannot be resolved, t stays Nothing and the Termin check below
            ' ends the activity.
            Dim wf As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(executionContext), IBaseWorkflowActivity)
            If Not wf Is Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)

                t = CType(WorkflowHelper.GetParamFromWorkflow(wf), Termin)

                CollToReturn = WorkflowHelper.GetTagDataFromWorkflow(wf)

            End If

            If t Is Nothing Then
                log.Warn("Kein Termin-Parameter vorhanden")
                Return ActivityExecutionStatus.Closed
            End If
            ' Falls back to an empty collection so the indexer writes below never hit Nothing.
            If CollToReturn Is Nothing Then CollToReturn = New NameValueCollection()

            Dim mgr As TORTERIODataSource = configservice.GetOrCreateDatasource("FM")

            ' The Art comparison is passed as a Boolean, so one call serves both kinds of item.
            Dim closed As Boolean = FMCommon.UwmItemClosed(mgr, t.ZuID, Art = "Katalog")
            ' ItemClosed is read back afterwards for logging, the ItemState entry and the branch
            ' below.
            Me.SetValue(ItemClosedProperty, If(closed, "Closed", "Open"))
            log.Info("Itemstate:" + ItemClosed.ToString)

            CollToReturn("ItemState") = ItemClosed
            If ItemClosed = "Open" Then
                If Art = "Katalog" Then
                    'Jeder Verantwortliche, der noch nicht quittiert hat, wird per Mail informiert
                    Dim PNRVerantwButNotFreigegeben = FMCommon.GetCatVerantwortung(mgr, t.ZuID, True)
                    Dim _quittiert = FMCommon.GetBearbeiterQuittiert(mgr, t.ZuID)
                    Dim _verantwortBearb = ""
                    ' Keeps responsible PNRs that have not acknowledged: with A;B;C and B
                    ' acknowledged the result is A;C, and empty segments from doubled or trailing
                    ' semicolons are dropped.
                    For Each AnzB In PNRVerantwButNotFreigegeben.Split(";"c)
                        If AnzB <> String.Empty AndAlso Not _quittiert.Contains(AnzB) Then
                            _verantwortBearb = _verantwortBearb + AnzB + ";"
                        End If
                    Next
                    _verantwortBearb = _verantwortBearb.TrimEnd(";"c)
                    Me.BearbeiterEmails = FMCommon.GetEmailFromPNR(mgr, _verantwortBearb, False, Nothing)
                    ' The department, and with it PostEmails, is derived from the same filtered
                    ' list as the recipients.
                    Dim AbtId = FMCommon.GetAbtIdFromPNR(mgr, _verantwortBearb)
                    Me.PostEmails = FMCommon.GetDienststelleEmailFromAbtId(mgr, AbtId)

                    CollToReturn("umsetzung") = " "
                Else
                    ' Either check failing marks the item Inactive and leaves the email outputs
                    ' and umsetzung unset.
                    If Not FMCommon.UwmRRItemActive(mgr, t.ZuID) OrElse Not FMCommon.UwmRRItemFreigegeben(mgr, t.ZuID) Then
                        CollToReturn("ItemState") = "Inactive"
                    Else
                        ' False and True select two person lists from GetCatVerantwortung; both
                        ' are filtered against the same acknowledgement list with the same rule as
                        ' the catalogue path.
                        Dim _bearbeiter = FMCommon.GetCatVerantwortung(mgr, t.ZuID, False)
                        log.Info("Bearbeiter: " + _bearbeiter)
                        Dim _verantwortBearb = FMCommon.GetCatVerantwortung(mgr, t.ZuID, True)
                        Dim _quittiert = FMCommon.GetBearbeiterQuittiert(mgr, t.ZuID)
                        log.Info("Quittierte Bearbeiter: " + Join(_quittiert.ToArray, ";"))
                        Dim _verantwortung = ""
                        Dim _verantwortungBearb = ""
                        For Each AnzB In _bearbeiter.Split(";"c)
                            If AnzB <> String.Empty AndAlso Not _quittiert.Contains(AnzB) Then
                                _verantwortung = _verantwortung + AnzB + ";"
                            End If
                        Next
                        For Each AnzB In _verantwortBearb.Split(";"c)
                            If AnzB <> String.Empty AndAlso Not _quittiert.Contains(AnzB) Then
                                _verantwortungBearb = _verantwortungBearb + AnzB + ";"
                            End If
                        Next
                        _verantwortung = _verantwortung.TrimEnd(";"c)
                        Me.BearbeiterEmails = FMCommon.GetEmailFromPNR(mgr, _verantwortung, False, Nothing)
                        Me.VerantwortEmails = FMCommon.GetEmailFromPNR(mgr, _verantwortungBearb, False, Nothing)
                        ' PostEmails here follows the department of the filtered Bearbeiter list,
                        ' not the responsible list.
                        Dim AbtId = FMCommon.GetAbtIdFromPNR(mgr, _verantwortung)
                        Me.PostEmails = FMCommon.GetDienststelleEmailFromAbtId(mgr, AbtId)
                        CollToReturn("umsetzung") = FMCommon.GetUmwUmsetzung(mgr, t.ZuID)
                    End If
                End If

            End If
            ' Logged on every path past the Termin check, including closed and inactive items,
            ' where it shows the unchanged property value.
            log.Info("Emails: " + Me.BearbeiterEmails)
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
