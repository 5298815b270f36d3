Imports System.Collections.Specialized
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Compiler
Imports System.Collections.Generic
Imports TORTERIO.Crypto
Imports TORTERIO.XMLStructure
Imports PMRuntime.ClientInterface
Imports RKVView.BLL.WebApiBase
Imports System
''' <summary>
''' Workflow activity that reads the persons listed for the current year and month and resolves each
''' to real persons. It queues at most one message per mobile number through PMEMail. Each message
''' holds a short link stored in WebShortLink.
''' </summary>
<Serializable()> _
Public Class BSBEigenkontrolleSMS
    Inherits Activity

#Region "Fields"
    <NonSerialized()> Private m_Param As BLL.EMExtEParam
    <NonSerialized()> Private m_TagData As NameValueCollection = Nothing
    ''' <summary>
    ''' m_Link fills #user#, #liegid#, #jahr# and #objid# from the row being processed.
    ''' m_MultipleLink fills only #user#. m_ShortLink's #guid# becomes the Id of the inserted
    ''' WebShortLink row.
    ''' </summary>
    <NonSerialized()> Private Const m_Link As String = "https://rkvview.example/RkvViewWeb/Login/Login?key=#user#&ReturnUrl=%2fRKVViewWeb%2fBrandschutz%2fBrandschutz%2fEigenkontrolle?liegid=#liegid#&jahr=#jahr#&bstyp=eigen&objid=#objid#"
    <NonSerialized()> Private Const m_MultipleLink As String = "https://rkvview.example/RkvViewWeb/Login/Login?key=#user#&ReturnUrl=%2fRKVViewWeb%2fBrandschutz%2fBrandschutz"
    <NonSerialized()> Private Const m_ShortLink As String = "https://rkvview.example/RKVViewWeb/SL?l=#guid#"
    ''' <summary>
    ''' Appended to a mobile number to form the recipient address handed to PMEMail.
    ''' </summary>
    <NonSerialized()> Private Const m_EmailDom As String = "@sms.extern"
#End Region


#Region "Methods"

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim cfgService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))

        If cfgService IsNot Nothing Then
            Dim ds As TORTERIODataSource = cfgService.GetOrCreateDatasource("FM")
            Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(BSBEigenkontrolleSMS))

            Dim wfa As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If wfa IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(CType(wfa, Activity))
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(CType(wfa, Activity))
            End If

            ' SMTP settings are read once and passed unchanged to every CreateEmail call below.
            Dim mailHost = WorkflowHelper.GetAppSetting("SMTPServer")
            Dim mailPort = WorkflowHelper.GetAppSetting("SMTPPort")
            Dim mailUser = WorkflowHelper.GetAppSetting("SMTPUser")
            Dim mailPass = WorkflowHelper.GetAppSetting("SMTPPass")
            Dim mailFrom = WorkflowHelper.GetAppSetting("MailFrom")

            ' The autosend flag is looked up for the workflow's Bereich and SubBereich and applies
            ' to every message.
            Dim autosend As Boolean = PMClient.AutoSend(ds, wfa.Bereich, wfa.SubBereich)

            ' Year and month come from the clock at run time, so a run near month end and one just
            ' after it read different sets.
            Dim resultTable As DataTable = ds.RunQuery("SELECT * FROM dbo.fnGetOpenBSEigenkontrollenPersonen(@jahr,@monat)", New Data.Common.DbParameter() {ds.GetNewParameter("@jahr", Now.Year), ds.GetNewParameter("@monat", Now.Month)})
            ' emails maps each recipient address to its message text. multipleEmails records
            ' addresses already switched to the general link.
            Dim emails As New Dictionary(Of String, String)
            Dim multipleEmails As New List(Of String)
            For Each row As DataRow In resultTable.Rows
                ' Rows with an empty PNR are skipped.
                If Not row("PNR").ToString() = [String].Empty Then
                    Dim ids = New HashSet(Of String)()
                    ' Fills ids with the real person numbers assigned to this PNR. The HashSet
                    ' keeps each person once per row.
                    FMPersonVirtuelle.GetZuweisungRealePersonen(ds, row("PNR").ToString(), False, 0, ids)
                    If ids.Count > 0 Then
                        For Each id As String In ids
                            ' A failure for one person is logged, and the loop moves on to the
                            ' next person.
                            Try
                                Dim OwnerData As DataRow = FMPerson.GetPersonErweitertByPNR(ds, id)
                                Dim OwnerCellphone As String = ""
                                If OwnerData IsNot Nothing Then
                                    OwnerCellphone = OwnerData("Handy").ToString
                                End If

                                Dim OwnerID = FMCommon.GetUIDbyPNR(ds, id)

                                ' HasOwner is True only when the UID is above zero and the Handy
                                ' field is non-empty. For example, UID 42 with an empty Handy
                                ' gives False, and UID 0 gives False.
                                Dim HasOwner As Boolean? = (OwnerID > 0)
                                HasOwner = If(OwnerCellphone <> String.Empty, HasOwner, False)

                                If HasOwner Then
                                    Dim rp As String = OwnerCellphone & m_EmailDom
                                    ' The owner's UID is encrypted and placed in the link as
                                    ' #user#.
                                    Dim EPNr = AESCrypto.EncryptByPassword(OwnerID, "abcdef", "zyxwvu")

                                    Dim linkGuid As Guid = Guid.NewGuid()

                                    ' On the first hit for an address, the row-specific link is
                                    ' stored under a new GUID. The message becomes that short link
                                    ' plus the singular request.
                                    If Not emails.ContainsKey(rp) Then
                                        Dim link As String = m_Link.Replace("#user#", EPNr).
                                                                    Replace("#eigenid#", row("eigenid")).
                                                                    Replace("#jahr#", row("jahr")).
                                                                    Replace("#liegid#", row("liegid")).
                                                                    Replace("#objid#", row("objid"))

                                        ds.ExcecuteNonQuery("INSERT INTO WebShortLink (Id,Longlink) VALUES (@uid,@link)", {ds.GetNewParameter("@uid", linkGuid),
                                                                                                                         ds.GetNewParameter("@link", link)})

                                        Dim slink As String = m_ShortLink.Replace("#guid#", linkGuid.ToString) & vbNewLine
                                        slink &= "Bitte um Durchführung der Eigenkontrolle."

                                        emails.Add(rp, slink)
                                    Else
                                        If Not multipleEmails.Contains(rp) Then
                                            Dim linkMultiple As String = m_MultipleLink.Replace("#user#", EPNr)

                                            ds.ExcecuteNonQuery("INSERT INTO WebShortLink (Id,Longlink) VALUES (@uid,@link)", {ds.GetNewParameter("@uid", linkGuid),
                                                                                                                             ds.GetNewParameter("@link", linkMultiple)})
                                            Dim slink As String = m_ShortLink.Replace("#guid#", linkGuid.ToString) & vbNewLine
                                            slink &= "Bitte um Durchführung der Eigenkontrollen."
                                            emails(rp) = slink
                                            multipleEmails.Add(rp)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                log.Error("Fehler beim Erstellen der EigenkontrolleSMS", ex)
                            End Try

                        Next
                    End If
                End If

            Next

            ' Sends one message per address. The shared tag data's "text" entry is overwritten
            ' before each call, so every mail carries its own text.
            For Each rp In emails.Keys
                Dim alertText = emails(rp)
                m_TagData("text") = alertText
                Try
                    PMEMail.CreateEmail(ds, rp, String.Empty, String.Empty, mailFrom, mailHost, mailPort, mailUser, mailPass, Nothing, m_Param, m_TagData, wfa.EventId, wfa.EventId, autosend, "RKV-View Prozessmanagement", String.Empty, alertText)
                Catch ex As Exception
                    ' A failed send is logged and the next address is processed.
                    log.Error("Fehler beim Erstellen der EigenkontrolleSMS", ex)
                    Continue For
                End Try

            Next

        End If
        ' Returns Closed whether or not any message was created.
        Return ActivityExecutionStatus.Closed
    End Function

#End Region

End Class
