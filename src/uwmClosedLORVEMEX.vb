' A workflow activity that checks whether the item a Termin refers to is still open and, if it is,
' collects the email addresses to notify. Execute takes the Termin parameter and the tag data from
' the running workflow, asks the FM data source whether the item is closed, and writes "Closed" or
' "Open" both to ItemClosed and to the tag key ItemState. For an open item it removes the
' personnel numbers that have already acknowledged, then turns the remaining ones into personal
' and department email addresses. Results leave the activity only through its dependency
' properties and the shared tag collection, so later activities must read them after this one
' closes.
Imports TORTERIO.BLL.PM.Parameters
Imports TORTERIO.BLL.FMCommon
Imports TORTERIO.PM.CodeActivities.Parameters
Imports TORTERIO.XMLStructure
Imports log4net
Imports PMRuntime.ClientInterface
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports System.Workflow.Runtime.Hosting
Imports System.ComponentModel
Imports System.Collections.Specialized

<Serializable()> _
Public Class UwmClosedLORVEMEX
    Inherits System.Workflow.ComponentModel.Activity

    Public Sub New()
    End Sub

    'Pass through in Which article the termin was send to.
    Public Shared ZuIdProperty As DependencyProperty = DependencyProperty.Register("ZuId", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    Public Property ZuId() As String
        Get
            Return CType(GetValue(ZuIdProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ZuIdProperty, value)
        End Set
    End Property

    'Invocation Art (Katalog, Objekt)
    Public Shared ArtProperty As DependencyProperty = DependencyProperty.Register("Art", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata("Katalog"))
    Public Property Art() As String
        Get
            Return CType(GetValue(ArtProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ArtProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Execute sets only "Closed" or "Open"; the empty default remains when there is no
    ''' configuration service or no Termin.
    ''' </summary>
    Public Shared ItemClosedProperty As DependencyProperty = DependencyProperty.Register("ItemClosed", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property ItemClosed() As String
        Get
            Return CType(GetValue(ItemClosedProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ItemClosedProperty, value)
        End Set
    End Property

    'Email addresses to send informations to.
    Public Shared BearbeiterEmailsProperty As DependencyProperty = DependencyProperty.Register("BearbeiterEmails", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property BearbeiterEmails() As String
        Get
            Return CType(GetValue(BearbeiterEmailsProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(BearbeiterEmailsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled only on the object path, from the standard responsible persons who have not yet
    ''' acknowledged.
    ''' </summary>
    Public Shared VerantwortEmailsProperty As DependencyProperty = DependencyProperty.Register("VerantwortEmails", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property VerantwortEmails() As String
        Get
            Return CType(GetValue(VerantwortEmailsProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(VerantwortEmailsProperty, value)
        End Set
    End Property


    Public Shared VerwalterEmailsProperty As DependencyProperty = DependencyProperty.Register("VerwalterEmails", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property PostEmails() As String
        Get
            Return CType(GetValue(PostEmailsProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(PostEmailsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' PostEmails and VerwalterEmails both read and write this registration, so a value set through
    ''' either one is returned by the other.
    ''' </summary>
    Public Shared PostEmailsProperty As DependencyProperty = DependencyProperty.Register("PostEmails", GetType(System.String), GetType(UwmClosedLORVEMEX), New PropertyMetadata(""))
    <[ReadOnly](True)> _
    Public Property VerwalterEmails() As String
        Get
            Return CType(GetValue(PostEmailsProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(PostEmailsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Always returns Closed, so the activity finishes in this one call; a missing configuration or
    ''' Termin only cuts the work short.
    ''' </summary>
    Protected Overrides Function Execute(ByVal ExecutionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim t As Termin = Nothing
        Dim ht As NameValueCollection = Nothing

        Dim Config As DefaultConfigurationService = CType(ExecutionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim Logging As ILog = LogManager.GetLogger(GetType(UwmClosed))

        ' Without a configuration service there is no data source, so nothing is read or set and
        ' the activity just closes.
        If Config Is Nothing Then
            'Falsche Konfiguration (Keine Datenquelle konfiguriert)
        Else
            Dim wf As IBaseWorkflowActivity = CType(WorkflowHelper.GetWorkflowFromContext(ExecutionContext), IBaseWorkflowActivity)
            If Not wf Is Nothing Then
                ' Called before the parameter is read so that GetParamFromWorkflow sees the
                ' reloaded event data.
                WorkflowHelper.ReloadEventParam(ExecutionContext)

                t = WorkflowHelper.GetParamFromWorkflow(wf)
                ht = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If

            ' A missing Termin can mean there is no workflow or no parameter; either case is
            ' logged and ends the activity with all outputs untouched.
            If t Is Nothing Then
                Logging.Warn("Kein Termin-Parameter vorhanden")
                Return ActivityExecutionStatus.Closed
            End If
            ' When the workflow supplies no tag data, an empty local collection keeps the
            ' assignments below from failing on Nothing.
            If ht Is Nothing Then ht = New NameValueCollection()

            Dim sourceFM As TORTERIODataSource = Config.GetOrCreateDatasource("FM")
            ' The third argument is true only for catalogue invocations; a true result becomes
            ' "Closed" and a false one becomes "Open".
            Dim newStatus As Boolean = UwmItemClosed(sourceFM, t.ZuID, Art = "Katalog")
            SetValue(ItemClosedProperty, If(newStatus = True, "Closed", "Open"))

            Logging.Info("Itemstate:" & ItemClosed.ToString)
            ' Writes into the workflow's tag collection when there is one, so later steps can
            ' branch on ItemState.
            ht("ItemState") = ItemClosed

            If ItemClosed = "Open" Then
                If Art = "Katalog" Then
                    Dim Verantwortung As String = GetCatVerantwortung(sourceFM, t.ZuID, True)
                    Dim quittiert As List(Of String) = GetBearbeiterQuittiert(sourceFM, t.ZuID)
                    Dim strBearbeiter As String = ""
                    Dim abtId As String
                    ' Builds a semicolon list of responsible persons who have not acknowledged,
                    ' skipping empty entries; e.g. "101;102;;103" with 102 acknowledged gives
                    ' "101;103;", which is trimmed to "101;103".
                    For Each s As String In Verantwortung.Split(";")
                        If s <> String.Empty AndAlso Not quittiert.Contains(s) Then strBearbeiter &= s & ";"
                    Next
                    strBearbeiter = strBearbeiter.TrimEnd(";")
                    ' If every responsible person has acknowledged, strBearbeiter is empty and
                    ' that empty list is what the lookups receive.
                    BearbeiterEmails = GetEmailFromPNR(sourceFM, strBearbeiter, False, Nothing)
                    abtId = GetAbtIdFromPNR(sourceFM, strBearbeiter)
                    PostEmails = GetDienststelleEmailFromAbtId(sourceFM, abtId)

                    ' Catalogue items get a single space for umsetzung instead of looked-up text.
                    ht("umsetzung") = " "
                Else
                    ' Object items are processed only when they are both active and released;
                    ' otherwise ItemState is overwritten with "Inactive" and no email property is
                    ' set.
                    If UwmRRItemActive(sourceFM, t.ZuID) AndAlso UwmRRItemFreigegeben(sourceFM, t.ZuID) Then
                        ' False selects the item's own processors, while the True call below
                        ' returns the standard responsible persons, as on the catalogue path.
                        Dim Bearbeiter As String = GetCatVerantwortung(sourceFM, t.ZuID, False)
                        Logging.Info("Bearbeiter: " & Bearbeiter)
                        Dim VerantwortungStandard As String = GetCatVerantwortung(sourceFM, t.ZuID, True)
                        Dim quittiert As List(Of String) = GetBearbeiterQuittiert(sourceFM, t.ZuID)
                        Logging.Info("Quittierte Bearbeiter: " & Join(quittiert.ToArray, ";"))
                        Dim strBearbeiter As String = ""
                        Dim strStandardVerantwortliche As String = ""
                        Dim abtId As String
                        For Each s As String In Bearbeiter.Split(";")
                            If s <> String.Empty AndAlso Not quittiert.Contains(s) Then strBearbeiter &= s & ";"
                        Next
                        For Each s As String In VerantwortungStandard.Split(";")
                            ' Both lists are filtered against the same acknowledged set, so anyone
                            ' who acknowledged is dropped from either one.
                            If s <> String.Empty AndAlso Not quittiert.Contains(s) Then strStandardVerantwortliche &= s & ";"
                        Next
                        strBearbeiter = strBearbeiter.TrimEnd(";")
                        BearbeiterEmails = GetEmailFromPNR(sourceFM, strBearbeiter, False, Nothing)
                        ' Unlike strBearbeiter, this list is passed on with its trailing
                        ' separator.
                        VerantwortEmails = GetEmailFromPNR(sourceFM, strStandardVerantwortliche, False, Nothing)
                        ' The department address comes only from the processors, not from the
                        ' standard responsible persons.
                        abtId = GetAbtIdFromPNR(sourceFM, strBearbeiter)
                        PostEmails = GetDienststelleEmailFromAbtId(sourceFM, abtId)

                        ht("umsetzung") = GetUmwUmsetzung(sourceFM, t.ZuID)

                    Else
                        ht("ItemState") = "Inactive"
                    End If
                End If
            End If
            ' Also logged when the item is closed or inactive, in which case BearbeiterEmails
            ' keeps whatever value it already had.
            Logging.Info("Emails: " & BearbeiterEmails)

        End If

        Return ActivityExecutionStatus.Closed

    End Function

    Private Sub InitializeComponent()
        Me.Name = "UwmClosedLORVEMEX"
    End Sub

End Class
