' Exports open order positions from a query into a tab-separated file at FileName, and records the
' outcome in atv_auftrag. Execute drives the run. It reads rows into Position objects, renames any
' earlier export to a timestamped backup, validates the positions, copies attached documents for
' the valid ones, writes the file, then sets the states. Validation messages collect in posErrors,
' which several methods share. They are written to the order's Bemerkung after the sent state is
' set, so every position with a message ends up in the error state.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports TORTERIO.XMLStructure
Imports TORTERIO.Common.Localizer
Imports TORTERIO.Web.Internet
Imports System.IO
Imports TORTERIO.Localizer
Imports CsvHelper.Configuration
Imports CsvHelper
Imports CsvHelper.Configuration.Attributes

<Serializable()>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SZLExportAuftrag
  Inherits Activity

  Private ds As TORTERIODataSource
  ''' <summary>
  ''' Keyed by the Position object itself, and Position has no equality override, so each object
  ''' read gets its own entry. SetPosError fills it and WritePosErrors reads it. It lives on the
  ''' instance and is not cleared here.
  ''' </summary>
  Private posErrors As New Dictionary(Of Position, List(Of String))

  <Serializable()>
  Private Enum AuftragState
    ''' <summary>
    ''' These numeric values are written as they are to statusnum by SetState.
    ''' </summary>
    Sendefreigabe = 11000
    Gesendet = 11200
    SendeFehler = 11100
  End Enum

  <System.Diagnostics.DebuggerNonUserCode()>
  Private Sub InitializeComponent()
    Me.Name = "SZLExportAuftrag"
  End Sub

  ''' <summary>
  ''' Registered as a workflow dependency property so the target path can be bound. It serves as the
  ''' CSV path, the base name for the backup and the parent of the Dokumente folder.
  ''' </summary>
  Public Shared FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", GetType(System.String), GetType(SZLExportAuftrag))
  Public Property FileName() As String
    Get
      Return CType(MyBase.GetValue(SZLExportAuftrag.FileNameProperty), String)
    End Get
    Set
      MyBase.SetValue(SZLExportAuftrag.FileNameProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' One exported line. CsvHelper writes the Name values as the header and orders the columns by
  ''' Index. Ignore keeps the two IDs out of the file, while they stay available for the document
  ''' lookup and the state updates.
  ''' </summary>
  Private Class Position
    <Name("lifnr")>
    <Index(1)>
    Public Property Lieferantennummer As String

    <Name("submi")>
    <Index(2)>
    Public Property Auftragsnummer As String

    <Name("unsez")>
    <Index(3)>
    Public Property UnserZeichen As String

    <Name("verkf")>
    <Index(4)>
    Public Property Verkaeufer As String

    <Name("vkmail")>
    <Index(5)>
    Public Property VerkaeuferMail As String

    <Name("kopftxt")>
    <Index(6)>
    Public Property Auftragstext As String

    <Name("posnr")>
    <Index(7)>
    Public Property Nummer As String

    <Name("matkl")>
    <Index(8)>
    Public Property Warengruppe As String

    <Name("txz01")>
    <Index(9)>
    Public Property Kurztext As String

    <Name("postxt")>
    <Index(10)>
    Public Property Langtext As String

    <Name("matbes")>
    <Index(11)>
    Public Property Materialtext As String

    <Name("menge")>
    <Index(12)>
    Public Property Menge As Integer

    <Name("meins")>
    <Index(13)>
    Public Property Mengeneinheit As String

    ''' <summary>
    ''' Written as a two-digit day and month and a four-digit year, separated by dots.
    ''' </summary>
    <Name("eeind")>
    <Index(14)>
    <Format("dd.MM.yyyy")>
    Public Property Lieferdatum As Date

    <Name("netpr")>
    <Index(15)>
    Public Property Nettopreis As Double

    <Name("kostl")>
    <Index(16)>
    Public Property Kostenstelle As String

    <Name("bsgru")>
    <Index(17)>
    Public Property Bestellgrund As String

    <Ignore>
    Public Property PosID As Integer

    <Ignore>
    Public Property AuftragID As Integer
  End Class

  Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
    Dim configService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
    ' Without the configuration service, or without the FM data source, nothing is read or written
    ' and the activity still closes normally.
    If Not configService Is Nothing Then
      ds = configService.GetOrCreateDatasource("FM")
      If ds IsNot Nothing Then
        Dim positions = GetPositions()
        If positions.Count = 0 Then
          LogHandler.LogInfo(GetType(SZLExportAuftrag), "Keine Daten für Auftragexport gefunden.")
          Return ActivityExecutionStatus.Closed
        End If

        ' The backup runs before validation, so an earlier export is moved aside even if no
        ' position turns out valid.
        BackupOldFile()

        Dim validPositions = ValidatePositions(positions)
        ProcessPositions(validPositions)

        ' Only validated positions reach the file. StreamWriter creates FileName or overwrites it.
        Using sr As New StreamWriter(FileName)
          Using writer As New CsvWriter(sr)
            writer.Configuration.Delimiter = vbTab
            writer.WriteRecords(validPositions)
          End Using
        End Using

        ' Positions with only length or person messages count as valid, so they are exported and
        ' marked Gesendet here. WritePosErrors then marks them SendeFehler, so that later call
        ' decides their final state.
        SetState(ds, AuftragState.Gesendet, validPositions.ToArray())
        WritePosErrors()
      End If
    End If

    Return ActivityExecutionStatus.Closed
  End Function

  Private Sub ProcessPositions(positions As IEnumerable(Of Position))
    For Each pos In positions
      SaveDocuments(pos)
    Next
  End Sub

  Private Sub SaveDocuments(pos As Position)
    ' The document key puts a hyphen back after the first four characters of the stripped order
    ' number and appends the PosID. For example, order 12345678 with PosID 42 gives 1234-5678_42.
    ' Substring throws for order numbers shorter than four characters.
    Dim documents = BLL.FMDocuments.SelectDocuments(ds, BLL.Documents.DocumentHelper.DocumentKeyType.None, $"{pos.Auftragsnummer.Substring(0, 4)}-{pos.Auftragsnummer.Substring(4)}_{pos.PosID}")
    For Each row As DataRow In documents.Rows
      Dim docToSave = BLL.FMDocuments.SelectDocument(ds, row("ID"))
      ' Each document is copied into a Dokumente folder beside the export. The name is built from
      ' the order number, position number, PosID and the document's Name plus its extension, for
      ' example 12345678_10_42_Plan.pdf.
      BLL.Documents.DocumentHelper.SaveDocument(ds, row("ID"), IO.Path.Combine(IO.Path.GetDirectoryName(FileName), "Dokumente", $"{pos.Auftragsnummer}_{pos.Nummer}_{pos.PosID}_{docToSave.Name}.{row("Ext")}"))
    Next
  End Sub

  Private Function GetPositions() As List(Of Position)
    ' Newest delivery dates come first, and this also sets the row order of the export.
    Dim sqlStr As String = "select  * from DI.qrr_SZL_AuftragExport order by auft_lieferdatum desc"
    Dim data = ds.RunQuery(sqlStr)

    Dim result As New List(Of Position)
    For Each row In data.Rows
      ' Hyphens are removed from the order number here and restored only for the document lookup.
      ' A null delivery date, quantity or price becomes the type default (Date.MinValue, 0, 0.0)
      ' through Nothing. The ID strings are converted implicitly into the Integer properties.
      Dim pos As New Position With {
        .AuftragID = row("auft_id").ToString(),
        .Auftragsnummer = row("auft_auftragsnummer").ToString().Replace("-", ""),
        .Kostenstelle = row("pos_kostenstelle").ToString(),
        .Kurztext = row("pos_kurztext").ToString(),
        .Langtext = row("pos_langtext").ToString(),
        .Lieferantennummer = row("auft_lieferantennummer").ToString(),
        .Lieferdatum = If(IsDBNull(row("auft_lieferdatum")), Nothing, row("auft_lieferdatum")),
        .Materialtext = row("pos_materialtext").ToString(),
        .Menge = If(IsDBNull(row("pos_menge")), Nothing, row("pos_menge")),
        .Mengeneinheit = row("pos_mengeneinheit").ToString(),
        .Nettopreis = If(IsDBNull(row("pos_nettopreis")), Nothing, row("pos_nettopreis")),
        .PosID = row("pos_id").ToString(),
        .Auftragstext = row("auft_text").ToString(),
        .UnserZeichen = row("auft_unserzeichen").ToString(),
        .Verkaeufer = row("auft_verkaeufer").ToString(),
        .VerkaeuferMail = row("auft_verkaeufermail").ToString(),
        .Warengruppe = row("pos_warengruppe").ToString(),
        .Bestellgrund = row("pos_bestellgrund").ToString(),
        .Nummer = row("pos_Nummer").ToString()
      }
      result.Add(pos)
    Next

    Return result
  End Function

  Private Sub SetState(ds As TORTERIODataSource, state As AuftragState, ParamArray positions As Position())
    ' Builds the list of ids to update: each AuftragID once, then every PosID as it occurs, all
    ' matched against atv_auftrag.id. For example, positions (Auftrag 5, Pos 7) and (Auftrag 5,
    ' Pos 8) give 5, 7, 8. An empty array updates nothing.
    Dim auftraege = (From pos As Position In positions Select pos.AuftragID).Distinct.ToList()
    auftraege.AddRange((From pos As Position In positions Select pos.PosID))
    For Each Auftrag In auftraege
      ds.RunQuery("update atv_auftrag set statusnum = @state where id = @auftragid", {ds.GetNewParameter("@auftragid", Auftrag), ds.GetNewParameter("@state", state)})
    Next
  End Sub

  Private Sub WritePosErrors()
    For Each posErr In posErrors
      Dim m = New BLL.InsertUpateManager(ds, "ATV_AUFTRAG")
      ' All messages of one position are joined with CR LF into the Bemerkung of the order
      ' selected by AuftragID.
      m.AddDataParameter("Bemerkung", String.Join(vbCr & vbLf, posErr.Value))
      m.AddWhereParameter("ID", posErr.Key.AuftragID)
      m.PerformUpdate()
    Next

    ' Every position with any message gets the error state, including positions that were
    ' exported.
    SetState(ds, AuftragState.SendeFehler, posErrors.Keys.ToArray)
  End Sub

  Private Sub BackupOldFile()
    If IO.File.Exists(FileName) Then
      ' An existing export is renamed in its own folder to its base name plus
      ' _yyyyMMdd_HHmmss.csv.bak, so each run leaves its own backup.
      IO.File.Move(FileName, IO.Path.Combine(IO.Path.GetDirectoryName(FileName), IO.Path.GetFileNameWithoutExtension(FileName) & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv.bak"))
    End If
  End Sub

  ''' <summary>
  ''' Gibt nur die validen Positionen zurück und setzt posErrors
  ''' </summary>
  Private Function ValidatePositions(positions As IEnumerable(Of Position)) As List(Of Position)
    Dim result As New List(Of Position)

    For Each pos In positions
      ' Checks that set posIsValid to False drop the position. The person-type and text-length
      ' checks only record a message, so such positions are still exported.
      Dim posIsValid = True

      If Not BLL.FMCommon.IsSomething(pos.Lieferantennummer) Then
        SetPosError(pos, "hat keine Lieferantennummer")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Auftragsnummer) Then
        SetPosError(pos, "hat keine Auftragsnummer")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.UnserZeichen) Then
        SetPosError(pos, "hat keinen Ausführenden")
        posIsValid = False
      Else
        Dim personenTable As DataTable = BLL.FMPerson.GetPersonByPNR(ds, pos.UnserZeichen)
        ' An unknown personnel number returns no rows and produces no message. Only a person who
        ' is found and whose Perstype differs from 10 is reported.
        If personenTable.Rows.Count > 0 AndAlso personenTable.Rows(0)("Perstype") <> 10 Then
          SetPosError(pos, "hat als Ausführenden keine gültige SAP-HR-Person")
        End If
      End If

      If Not BLL.FMCommon.IsSomething(pos.Warengruppe) Then
        SetPosError(pos, "hat keine Warengruppe")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Kurztext) Then
        SetPosError(pos, "hat keinen Kurztext")
        posIsValid = False
      ElseIf pos.Kurztext.Length > 40 Then
        SetPosError(pos, "hat einen zu langen Kurztext (>40 Zeichen)")
      End If

      If BLL.FMCommon.IsSomething(pos.Langtext) Then
        If pos.Langtext.Length > 72 Then SetPosError(pos, "hat einen zu langen Langtext (>72 Zeichen)")
      End If

      If BLL.FMCommon.IsSomething(pos.Materialtext) Then
        If pos.Materialtext.Length > 72 Then SetPosError(pos, "hat einen zu langen Materialtext (>72 Zeichen)")
      End If

      If Not BLL.FMCommon.IsSomething(pos.Menge) Then
        SetPosError(pos, "hat keine Menge")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Mengeneinheit) Then
        SetPosError(pos, "hat keine Mengeneinheit")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Lieferdatum) Then
        SetPosError(pos, "hat kein Lieferdatum")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Nettopreis) Then
        SetPosError(pos, "hat keinen Nettopreis")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Kostenstelle) Then
        SetPosError(pos, "hat keine Kostenstelle")
        posIsValid = False
      End If

      If Not BLL.FMCommon.IsSomething(pos.Nummer) Then
        SetPosError(pos, "hat keine Position")
        posIsValid = False
      End If

      If posIsValid Then
        result.Add(pos)
      End If
    Next

    Return result
  End Function

  Private Sub SetPosError(pos As Position, message As String)
    ' Messages read like "Position 10 hat keine Menge". The same text is logged as a warning
    ' together with AuftragID and PosID.
    Dim msg As String = $"Position {pos.Nummer} {message}"
    If (Not posErrors.ContainsKey(pos)) Then
      posErrors.Add(pos, New List(Of String))
    End If

    posErrors(pos).Add(msg)
    LogHandler.LogWarn(GetType(SZLExportAuftrag), $"Auftrag {pos.AuftragID}, PosID {pos.PosID}: {msg}")
  End Sub
End Class
