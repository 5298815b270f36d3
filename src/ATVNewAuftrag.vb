' Workflow activity that reloads the current order and its tag data from the triggering event,
' then writes location details and notification addresses back into that tag collection. The lieg
' and obj entries come from location lookups, and raum is built from the floor and room. Emails
' holds the addresses of the order's processors who also appear in the NewAuftragPNRs entry.
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.BLL
Imports System.Collections.Specialized
<Serializable()> _
  Public Class ATVNewAuftrag
  Inherits Activity
  ' Implement constructor
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Not serialized; both fields are fetched again from the workflow on every run.
  ''' </summary>
  <NonSerialized()> _
  Dim m_Param As Auftrag
  <NonSerialized()> _
  Dim m_TagData As NameValueCollection = Nothing

  ' Override execute method
  Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
    Dim ds As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
    If Not ds Is Nothing Then
      Dim fmds As TORTERIODataSource = ds.GetOrCreateDatasource("FM")
      Dim activity As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

      If Not activity Is Nothing Then
        WorkflowHelper.ReloadEventParam(executionContext)
        m_Param = WorkflowHelper.GetParamFromWorkflow(activity)
        m_TagData = WorkflowHelper.GetTagDataFromWorkflow(activity)
      End If

      ' Kopie der Liegenschaft
      Dim drAuftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(fmds, m_Param.ID)
      Dim etg As String = ""
      ' Cleared first so a short location leaves these entries empty and keeps no values from
      ' earlier.
      m_TagData("lieg") = ""
      m_TagData("obj") = ""
      m_TagData("raum") = ""

      ' Location length decides depth: at least 6 characters gives property data, at least 10
      ' object data, more than 14 a room entry.
      If drAuftrag("Standort").ToString.Length >= 6 Then
        m_TagData("lieg") = FMLiegenschaftsLayer.GetLiegDaten(fmds, Left(drAuftrag("Standort").ToString, 6), False, False)
      End If

      If drAuftrag("Standort").ToString.Length >= 10 Then
        m_TagData("obj") = FMObjektLayer.GetObjektDaten(fmds, Left(drAuftrag("Standort").ToString, 10), False)
      End If

      If drAuftrag("Standort").ToString.Length > 14 Then
        ' The third "-" segment is the floor: 100 yields "EG ", 98 yields "2.UG ", 103 yields
        ' "3.OG ".
        Dim ebene As Integer = drAuftrag("Standort").Split("-")(2)
        Select Case ebene
          Case Is < 100
            etg &= 100 - ebene & ".UG "
          Case Is = 100
            etg = etg & "EG "
          Case Is > 100
            etg = etg & CStr(ebene - 100) & ".OG "
        End Select
        ' Appends door number, else room book number, else the location id itself; single quotes
        ' are doubled to keep the SQL literal intact.
        etg = etg & fmds.GetValue("SELECT case when TUERSNR<>'' then TUERSNR else case when RAUMBUCHNUMMER<>'' then RAUMBUCHNUMMER else RKV_ID end end FROM QRR_RAUM WHERE RKV_ID='" & drAuftrag("Standort").ToString().Replace("'", "''") & "'")
        m_TagData("raum") = etg
      End If

      Dim AllPNRs As String = m_TagData("NewAuftragPNRs")
      Dim plm As String = ""
      Dim PNR As String
      ' A processor is kept only if it equals a whole entry of NewAuftragPNRs split on semicolons,
      ' commas and spaces: Bearbeiter "A1;B2" with list "A1, C3" gives "A1;".
      For Each PNR In m_Param.Bearbeiter.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        ' The PNR must equal a whole entry of the list.
        If Array.IndexOf(AllPNRs.Split(";, ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries), PNR) >= 0 Then
          plm &= PNR & ";"
        End If
      Next
      ' The trailing semicolon is removed before the addresses are looked up.
      Dim EmailsPerNotice As String = FMCommon.GetEmailFromPNR(fmds, plm.TrimEnd(";"), True, Nothing)


      m_TagData("Emails") = EmailsPerNotice

    End If




    Return ActivityExecutionStatus.Closed
  End Function
End Class
