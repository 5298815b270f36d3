' Expands a semicolon-separated PNRs list for a workflow step and derives Dienststellen, Emails
' and DienstEmails from it. Execute first replaces each PNR starting with "7" by the distinct PNRs
' that FMPersonVirtuelle returns for it. It then asks FMCommon for Dienststellen and Emails from
' the expanded list, and lastly, if the DienstmailsEnabled setting allows it, for DienstEmails
' from Dienststellen. All lookups use the "FM" data source from the DefaultConfigurationService,
' and without that service the activity closes without changing anything.
Imports System
Imports System.CodeDom
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.ComponentModel.Compiler
Imports TORTERIO.PM.Helpers

Imports System.Data.SqlClient
Imports System.Web.Mail
Imports TORTERIO.BLL

<Serializable()> _
Public Class EmailBuilder
    Inherits Activity

    ''' <summary>
    ''' These are dependency properties, so workflow bindings can supply and read the values. Only
    ''' Remind and ErrorString are registered with defaults.
    ''' </summary>
    Public Shared DienststellenProperty As DependencyProperty = DependencyProperty.Register("Dienststellen", GetType(System.String), GetType(EmailBuilder))
    Public Shared PNRsProperty As DependencyProperty = DependencyProperty.Register("PNRs", GetType(System.String), GetType(EmailBuilder))
    Public Shared EmailsProperty As DependencyProperty = DependencyProperty.Register("Emails", GetType(System.String), GetType(EmailBuilder))
    Public Shared DienstEmailsProperty As DependencyProperty = DependencyProperty.Register("DienstEmails", GetType(System.String), GetType(EmailBuilder))
    Public Shared RemindProperty As DependencyProperty = DependencyProperty.Register("Remind", GetType(System.Boolean), GetType(EmailBuilder), New PropertyMetadata(True))
    Public Shared ErrorStringProperty As DependencyProperty = DependencyProperty.Register("ErrorString", GetType(System.String), GetType(EmailBuilder), New PropertyMetadata(""))

#Region "Properties"
    Public Property ErrorString As String
        Get
            Return GetValue(ErrorStringProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ErrorStringProperty, value)
        End Set
    End Property
    Public Property Remind As Boolean
        Get
            ' The stored Boolean is turned into "True" or "False" and parsed back by CBool, so the
            ' default True comes through unchanged.
            Return CBool(CStr(GetValue(RemindProperty)))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(RemindProperty, value)
        End Set
    End Property
    Public Property Dienststellen As String
        Get
            Return GetValue(DienststellenProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DienststellenProperty, value)
        End Set
    End Property

    Public Property PNRs As String
        Get
            Return GetValue(PNRsProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(PNRsProperty, value)
        End Set
    End Property

    Public Property Emails As String
        Get
            Return GetValue(EmailsProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(EmailsProperty, value)
        End Set
    End Property

    Public Property DienstEmails As String
        Get
            Return GetValue(DienstEmailsProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DienstEmailsProperty, value)
        End Set
    End Property
#End Region

    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim config As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        Dim ds As TORTERIO.XMLStructure.TORTERIODataSource
        If Not config Is Nothing Then
            ds = config.GetOrCreateDatasource("FM")
            If Me.PNRs IsNot Nothing Then
                ' The split array is taken once from the original PNRs, so values written back
                ' below are not looped over again. Empty entries such as the gap in "1;;2" are
                ' skipped.
                For Each pnr As String In Me.PNRs.Split(";".ToArray, StringSplitOptions.RemoveEmptyEntries)

                    If pnr.StartsWith("7") Then
                        Dim dt As DataTable = FMPersonVirtuelle.GetZuweisungVirtuellePersonAktivInaktiv(ds, pnr, False)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            Dim repl As String = Join(dt.Rows.Cast(Of Object).Select(Function(dr) DirectCast(dr, DataRow)).Select(Function(dr) dr("PNR").ToString).Distinct.ToArray, ";")
                            ' Every token equal to pnr is replaced by the joined result, so PNRs
                            ' "700;123" with rows giving PNR 11 and 12 becomes "11;12;123". This
                            ' split keeps empty entries, so gaps survive.
                            Me.PNRs = Join(Me.PNRs.Split(";"c).Select(Function(p) If(p = pnr, repl, p)).ToArray, ";")
                        End If
                    End If
                Next

                ' Both lookups use the expanded PNR list, and the Emails lookup also receives
                ' ErrorString.
                Me.Dienststellen = FMCommon.GetAbtIdFromPNR(ds, Me.PNRs)

                Me.Emails = FMCommon.GetEmailFromPNR(ds, Me.PNRs, False, Me.ErrorString)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so DienstEmails is only
            ' touched when Dienststellen holds text. Otherwise DienstEmails keeps its previous
            ' value.
            If Me.Dienststellen <> String.Empty Then
                Dim enabled = WorkflowHelper.GetAppSetting("DienstmailsEnabled")

                ' The lookup runs only when the setting reads "true" in any letter case. Any other
                ' value clears DienstEmails to an empty string.
                If enabled <> String.Empty AndAlso enabled.ToLower = "true" Then
                    Me.DienstEmails = FMCommon.GetDienststelleEmailFromAbtId(ds, Me.Dienststellen)
                Else
                    Me.DienstEmails = ""
                End If
            End If

        End If
        Return ActivityExecutionStatus.Closed
    End Function
End Class
