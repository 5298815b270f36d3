' Workflow activity that, for each order a selection query returns for one area, fills a URL
' template with the order's URL-encoded data and writes the result as an Internet shortcut (.url)
' file into a folder. For each order it also stores a send record. A new GUID is placed both in
' the link and in that record. Area, template, folder and the two selection flags are dependency
' properties that must be set before the workflow runs. Any exception stops the loop and faults
' the activity, but files and records already written stay. Without a configuration service the
' activity closes without doing anything.
Imports System.Data.Common
Imports System.Workflow.ComponentModel
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports System.Web
Imports System.Globalization
Imports DOX.Framework.Core
Imports TORTERIO.PM.Runtime.ClientInterface

<Serializable()> _
  Public Class ATVAuftragCreateWebLink
  Inherits System.Workflow.ComponentModel.Activity
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Area filter handed to the order selection; it defaults to 2 through the property metadata.
  ''' </summary>
  Public Property BereichId As Integer
    Get
      Return CStr(GetValue(BereichIdProperty))
    End Get
    Set(value As Integer)
      SetValue(BereichIdProperty, value)
    End Set
  End Property
  Public Shared BereichIdProperty As DependencyProperty = _
      DependencyProperty.Register("BereichId", GetType(System.Int32), _
      GetType(ATVAuftragCreateWebLink), New PropertyMetadata(2))

  ''' <summary>
  ''' Template whose @-placeholders Execute replaces by plain string Replace; a placeholder missing
  ''' from the template is simply not filled.
  ''' </summary>
  Public Property Url As String
    Get
      Return GetValue(UrlProperty)
    End Get
    Set(value As String)
      SetValue(UrlProperty, value)
    End Set
  End Property
  Public Shared UrlProperty As DependencyProperty = _
      DependencyProperty.Register("Url", GetType(System.String), _
      GetType(ATVAuftragCreateWebLink), New PropertyMetadata("http://cloudservices.example/RKVViewWeb/Ticketing/Ticketing/SelectPage?auid=YOUR_AUID&newpage=true&atvuid=@answerid&Auftragsnummer=@Auftragsnummer&Kurztitel=@Kurztitel&Langtitel=@Langtitel&Taetigkeit=@Taetigkeit&Standort=@Standort&Anlage=@Anlage&Kategorie=@Kategorie&Firma=@Firma&FMKoordinator=@FMKoordinator"))

  ''' <summary>
  ''' Target folder, empty by default; Path.Combine with an empty folder yields the bare file name,
  ''' which is then resolved against the current working directory.
  ''' </summary>
  Public Property LinkFilePath As String
    Get
      Return GetValue(LinkFilePathProperty)
    End Get
    Set(value As String)
      SetValue(LinkFilePathProperty, value)
    End Set
  End Property
  Public Shared LinkFilePathProperty As DependencyProperty = _
      DependencyProperty.Register("LinkFilePath", GetType(System.String), _
      GetType(ATVAuftragCreateWebLink), New PropertyMetadata(""))

  ''' <summary>
  ''' Passed unchanged to the order selection as its last argument.
  ''' </summary>
  Public Property IgnoreSammelSubAuftraege As Boolean
    Get
      Return GetValue(IgnoreSammelSubAuftraegeProperty)
    End Get
    Set(value As Boolean)
      SetValue(IgnoreSammelSubAuftraegeProperty, value)
    End Set
  End Property
  Public Shared IgnoreSammelSubAuftraegeProperty As DependencyProperty = _
      DependencyProperty.Register("IgnoreSammelSubAuftraege", GetType(System.Boolean), _
      GetType(ATVAuftragCreateWebLink), New PropertyMetadata(False))

  Public Property IncludeBearbeiterAndAusfuehrende As Boolean
    Get
      Return GetValue(IncludeBearbeiterAndAusfuehrendeProperty)
    End Get
    Set(value As Boolean)
      SetValue(IncludeBearbeiterAndAusfuehrendeProperty, value)
    End Set
  End Property
  Public Shared IncludeBearbeiterAndAusfuehrendeProperty As DependencyProperty = _
      DependencyProperty.Register("IncludeBearbeiterAndAusfuehrende", GetType(System.Boolean), _
      GetType(ATVAuftragCreateWebLink), New PropertyMetadata(False))

  Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
    Dim ds As DefaultConfigurationService = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
    If Not ds Is Nothing Then
      Dim fmds As TORTERIODataSource = ds.GetOrCreateDatasource("FM")
      Dim aw As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

      Try
        ' The whole batch shares one Try, so a failure on any row skips every later row.
        Dim auftraege As DataTable = FMAuftragsverwaltung.SelectAuftrageToMail(fmds, BereichId, IncludeBearbeiterAndAusfuehrende, IgnoreSammelSubAuftraege)

        For i As Integer = 0 To auftraege.Rows.Count - 1
          Dim aRow As DataRow = auftraege.Rows(i)
          Dim av As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(fmds, CInt(aRow("ID")))
          Dim rc As New RaumIDToStandortConverter : rc.Ds = fmds
          Dim s1 As String = av("Standort").ToString()
          Dim lieg As String = String.Empty
          ' An empty or shorter-than-6 location leaves lieg empty. A value of 10 or more
          ' characters is converted from its first 10, and one of 6 to 9 from its first 6, so 12
          ' characters use 10 and 8 characters use 6.
          If s1 = String.Empty OrElse s1.Length < 6 Then
          Else
            If s1.Length >= 10 Then
              lieg = rc.Convert(av("Standort").ToString().Substring(0, 10), GetType(String), Nothing, CultureInfo.CurrentCulture)
            Else
              lieg = rc.Convert(av("Standort").ToString().Substring(0, 6), GetType(String), Nothing, CultureInfo.CurrentCulture)
            End If
            ' Trailing CR and LF characters from the converter are removed so no line break ends
            ' up inside the shortcut's URL line.
            lieg = lieg.TrimEnd(vbCrLf.ToCharArray)
          End If
          Dim oAssignedHID = FMAuftragsverwaltung.GetAssignedHID(fmds, CInt(aRow("ID")))

          Dim HID As String = String.Empty
          ' The element path is resolved only when an element is assigned; its names are joined
          ' with " - ".
          If oAssignedHID <> String.Empty Then
            HID = DataElements.SelectRecursiveNameFromElement(fmds, New HID(oAssignedHID), " - ")
          End If
          Dim KAT As String = FMAuftragsverwaltung.GetKatByID(fmds, av("Kategorie")).ToString


          Dim fc As New FirmaConverter : fc.Ds = fmds

          Dim FIRMA = fc.Convert(av, GetType(String), Nothing, CultureInfo.CurrentCulture)

          ' The same GUID goes into the link as @answerid and into InsertAtvMailSend, which ties
          ' each written file to its database record.
          Dim linkid As Guid = Guid.NewGuid()
          ' The file name combines order number and the current time formatted by ToX14Date;
          ' WriteAllText replaces any existing file with the same name.
          Dim outputfile As String = IO.Path.Combine(LinkFilePath, "Auftrag_" & av("Auftragsnummer").ToString() & "_" & FMCommon.ToX14Date(Now) & ".url")

          ' Every value is URL-encoded so spaces or & in order texts cannot break the query
          ' string; @Taetigkeit takes the Bemerkung column and @FMKoordinator is always filled
          ' with an empty value.
          Dim outputcontent As String = Url.Replace("@answerid", HttpUtility.UrlEncode(linkid.ToString()))
          outputcontent = outputcontent.Replace("@Auftragsnummer", HttpUtility.UrlEncode(av("Auftragsnummer").ToString()))
          outputcontent = outputcontent.Replace("@Kurztitel", HttpUtility.UrlEncode(av("Kurztitel")))
          outputcontent = outputcontent.Replace("@Langtitel", HttpUtility.UrlEncode(av("Langtitel")))
          outputcontent = outputcontent.Replace("@Taetigkeit", HttpUtility.UrlEncode(av("Bemerkung")))
          outputcontent = outputcontent.Replace("@Standort", HttpUtility.UrlEncode(lieg))
          outputcontent = outputcontent.Replace("@Anlage", HttpUtility.UrlEncode(HID))
          outputcontent = outputcontent.Replace("@Kategorie", HttpUtility.UrlEncode(KAT))
          outputcontent = outputcontent.Replace("@Firma", HttpUtility.UrlEncode(FIRMA))
          outputcontent = outputcontent.Replace("@FMKoordinator", HttpUtility.UrlEncode(""))

          ' Internet shortcut layout: an [InternetShortcut] header line, then a URL= line, each
          ' ended by CRLF.
          IO.File.WriteAllText(outputfile, String.Format("[InternetShortcut]{0}URL={1}{0}", vbCrLf, outputcontent))
          'Datenbank anlegen
          FMAuftragsverwaltung.InsertAtvMailSend(fmds, aRow("ID"), Date.Now, -1, linkid)
        Next
      Catch ex As Exception
        ' An error event is raised only when the workflow was found in the context; the activity
        ' faults either way.
        If Not aw Is Nothing Then
          PMClient.CreateErrorEvent(fmds, ex, aw.EventSenderId, aw.Bereich, aw.SubBereich)
        End If
        Return ActivityExecutionStatus.Faulting
      End Try
    End If

    Return ActivityExecutionStatus.Closed
  End Function

End Class
