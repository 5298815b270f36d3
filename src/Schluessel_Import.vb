' Imports one lock system (the system whose id is SAId) from an Excel workbook as a workflow
' activity. Execute first deletes all rows of that system through delete_SA. It then reads the key
' sheet column by column: each column from 11 onward is a cylinder, each row from 4 down is a key,
' and the first column pass also creates every key and its person assignment. The marks in each
' column are bulk copied as key-to-cylinder rows, and the cylinder is then tied to doors. All of
' this shares the data source field ds. A transaction is begun on ds before the delete and
' committed after the last column, and any exception that reaches Execute's catch rolls it back.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.ComponentModel.Serialization
Imports System.Workflow.Runtime
Imports System.Workflow.Activities
Imports System.Workflow.Activities.Rules
Imports PMRuntime.ClientInterface
Imports TORTERIO.XMLStructure
Imports TORTERIO.Workflow.Runtime.Activities.Client
Imports PM.Schliessplan.Common
Imports TORTERIO.BLL
Imports OfficeOpenXml

<Serializable()>
Public Class Schluessel_Import
    Inherits Activity

    ''' <summary>
    ''' One key-to-cylinder mark collected while one cylinder column is read; its three fields match
    ''' the three columns that insert_zuweisungen bulk copies.
    ''' </summary>
    private class Zuweisung
        Public KeyNR As String
        Public ZylNR As String
        Public Anlage As Integer
    end class

    Private m_ExecutionContext As ActivityExecutionContext
    ''' <summary>
    ''' Set at the start of Execute and used by every helper, so the helpers only work once Execute
    ''' has run that far.
    ''' </summary>
    Private ds As XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' A cylinder with this number and no worksheet of its own is assigned to every door in
    ''' qrr_tuer rather than to one door.
    ''' </summary>
    Const ZYLNR_GENRALZUGANG = "I999301"
    ''' <summary>
    ''' Sheet layout: cylinder numbers and names both come from row 3, so they are read from the
    ''' same cell; keys start at row 4; columns 4, 5, 6 and 9 hold surname, first name, personnel
    ''' number and key number.
    ''' </summary>
    Const tStartColZylinder = 11 'K
    Const tStartRowSchluessel = 4
    Const tRowZylinderNr = 3
    Const tRowZylinderName = 3
    Const tSpalteSchluesselnr = 9
    Const tSpalteSchluesselVorname = 5
    Const tSpalteSchluesselNachname = 4 'D
    Const tSpalteSchluesselPNR = 6
    ''' <summary>
    ''' The five inputs are stored as dependency properties so the workflow can bind them; SAId and
    ''' HerstellerId are strings and go through CInt at each use, so a non-numeric value throws
    ''' there.
    ''' </summary>
    Public Shared ExcelPathProperty As DependencyProperty = DependencyProperty.Register("ExcelPath", GetType(System.String), GetType(Schluessel_Import))
    Public Shared SAIdProperty As DependencyProperty = DependencyProperty.Register("SAId", GetType(System.String), GetType(Schluessel_Import))
    Public Shared HerstellerIdProperty As DependencyProperty = DependencyProperty.Register("HerstellerId", GetType(System.String), GetType(Schluessel_Import))
    Public Shared ZylindertrennzeichenProperty As DependencyProperty = DependencyProperty.Register("Zylindertrennzeichen", GetType(System.String), GetType(Schluessel_Import))
    ''' <summary>
    ''' Mappe names the worksheet that holds the key/cylinder matrix.
    ''' </summary>
    Public Shared MappeProperty As DependencyProperty = DependencyProperty.Register("Mappe", GetType(System.String), GetType(Schluessel_Import))

    Public Property ExcelPath() As String
        Get
            Return CType(MyBase.GetValue(Schluessel_Import.ExcelPathProperty), System.String)
        End Get

        Set(ByVal value As String)
            MyBase.SetValue(Schluessel_Import.ExcelPathProperty, value)
        End Set
    End Property

    Public Property SAId() As String
        Get
            Return CType(MyBase.GetValue(Schluessel_Import.SAIdProperty), System.String)
        End Get

        Set(ByVal value As String)
            MyBase.SetValue(Schluessel_Import.SAIdProperty, value)
        End Set
    End Property

    Public Property HerstellerId() As String
        Get
            Return CType(MyBase.GetValue(Schluessel_Import.HerstellerIdProperty), System.String)
        End Get

        Set(ByVal value As String)
            MyBase.SetValue(Schluessel_Import.HerstellerIdProperty, value)
        End Set
    End Property

    Public Property Zylindertrennzeichen() As String
        Get
            Return CType(MyBase.GetValue(Schluessel_Import.ZylindertrennzeichenProperty), System.String)
        End Get

        Set(ByVal value As String)
            MyBase.SetValue(Schluessel_Import.ZylindertrennzeichenProperty, value)
        End Set
    End Property

    Public Property Mappe() As String
        Get
            Return CType(MyBase.GetValue(Schluessel_Import.MappeProperty), System.String)
        End Get

        Set(ByVal value As String)
            MyBase.SetValue(Schluessel_Import.MappeProperty, value)
        End Set
    End Property

    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim configService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        Dim _ds As XMLStructure.TORTERIODataSource = configService.GetOrCreateDatasource("FM")
        Me.ds = _ds
        ''im RecForm sollten die Parameter eingegeben werden
        Me.m_ExecutionContext = executionContext

        ' Exceptions rethrown by delete_SA, insert_zuweisungen or AssignKeyToPerson end up here,
        ' are logged, and roll back the whole run.
        Try
            If configService IsNot Nothing Then
                Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
                ' The transaction object is passed on only to the bulk copy; commit and rollback
                ' are called on ds itself.
                Dim tran As Data.Common.DbTransaction = Me.ds.BeginTransaction()
                ' The delete runs before the workbook is opened, so the import replaces the
                ' system's data instead of merging it, and a failure while reading the workbook
                ' rolls the delete back.
                delete_SA()
                Using p As ExcelPackage = New ExcelPackage(New IO.FileInfo(Me.ExcelPath), False)
                    LogHandler.LogInfo(GetType(Schluessel_Import), "Schluessel_Import")
                    Dim SheetSchl As String = Mappe
                    LogHandler.LogError(Me.GetType, SheetSchl)
                    Dim sh As ExcelWorksheet = p.Workbook.Worksheets(SheetSchl)
                    ' lastRow and lastCol bound both loops to the used range of the key sheet.
                    Dim lastRow As Integer = sh.Dimension.End.Row
                    Dim lastCol As Integer = sh.Dimension.End.Column
                    Dim schluessel_nr As String = ""
                    Dim schluessel_anzahl As Integer = 1
                    Dim schluessel_name As String = ""
                    Dim key_vname As String
                    Dim key_nname As String
                    Dim key_pnr As String
                    Dim ZylNr As String = ""
                    Dim ZylName As String = ""
                    ' Anz, zylArt, zylLaenge and zylSystem are never reassigned, so every cylinder
                    ' is stored with count 1 and empty type, length and system.
                    Dim Anz As Integer = 1
                    Dim zylArt As String = ""
                    Dim zylLaenge As String = ""
                    Dim zylSystem As String = ""
                    'Spaltenweiser Import der Zylinder mit Inhalten: hier über Excel mit $ fixiert
                    For iSpalte = tStartColZylinder To lastCol
                        ' The loop stops at the first empty header, so cylinder columns after a
                        ' gap are ignored. For example, with headers in K, L and N and M empty,
                        ' only K and L are imported.
                        Dim tmp As String = sh.Cells(tRowZylinderNr, iSpalte).Value
                        'Abbruch bei erster Leerspalte (beim Zylinder)
                        If (tmp Is Nothing Or tmp = "") Then Exit For
                        ZylNr = Trim(tmp)
                        ZylName = Trim(CType(sh.Cells(tRowZylinderName, iSpalte).Value, String))
                        ' Number and name come from the same cell, so this holds whenever the
                        ' trimmed header is non-empty; a header of only spaces passes the stop
                        ' test but inserts no cylinder, while the marks in its column are still
                        ' collected under an empty cylinder number.
                        If ZylNr <> "" AndAlso ZylName <> "" Then
                            insert_zylinder(ZylNr, ZylName, Anz, zylArt, zylSystem, zylLaenge)
                        End If

                        ' A new list for each column, so the marks of each cylinder go out in one
                        ' bulk copy.
                        Dim Zuweisungen As New List(Of Zuweisung)

                        ' Every row up to lastRow is read; an empty key cell gives an empty key
                        ' number, which is then looked up and created like any other.
                        For i = tStartRowSchluessel To lastRow
                            schluessel_nr = Trim(sh.Cells(i, tSpalteSchluesselnr).Value)
                            schluessel_anzahl = 1

                            Dim cmd As String
                            'erst den Schlüssel anlegen, dann die Zuweisungen
                            'die Keys dürfen nur einmal in der Tabelle vorkommen
                            If (iSpalte = tStartColZylinder) Then
                                ' delete_SA has already emptied this system's keys, so this query
                                ' can only find keys created earlier in this same run.
                                cmd = "select schluessel_nr from t_schlm_schluessel where schluessel_nr='" & SqlText(schluessel_nr) & "' and anlagen_id=" & CInt(SAId)
                                If (ds.RunQuery(cmd).Rows.Count <= 0) Then
                                    key_nname = sh.Cells(i, tSpalteSchluesselNachname).Value
                                    key_vname = sh.Cells(i, tSpalteSchluesselVorname).Value
                                    key_pnr = sh.Cells(i, tSpalteSchluesselPNR).Value
                                    ' Stored as "Nachname Vorname", surname first, separated by
                                    ' one space.
                                    schluessel_name = key_nname & " " & key_vname
                                    CreateSchluessel(schluessel_nr, schluessel_name, schluessel_anzahl, CInt(SAId), CInt(HerstellerId), key_pnr)
                                End If
                            End If
                            ' Any cell that FMCommon.IsSomething accepts counts as a mark for this
                            ' key and cylinder; the cell content itself is not stored.
                            If FMCommon.IsSomething(sh.Cells(i, iSpalte).Value) Then
                                Zuweisungen.Add(New Zuweisung() With {.KeyNR = schluessel_nr, .ZylNR = ZylNr, .Anlage = SAId})
                            End If
                        Next
                        ' Written after all rows of the column and before the door assignment; a
                        ' failure here is rethrown and aborts the whole import.
                        insert_zuweisungen(Zuweisungen, tran)

                        'Zuweisung der Türen zum Zylinder (ggf. aus eigenem Sheet
                        Dim zylSheet = p.Workbook.Worksheets(ZylNr)
                        ' A worksheet named exactly like the cylinder number lists that cylinder's
                        ' doors; without one, the doors are worked out from the cylinder number.
                        If zylSheet Is Nothing Then
                            If ZylNr = ZYLNR_GENRALZUGANG Then
                                AssignAllTuerenToZylinder(ZylNr)
                            Else
                                Try
                                    ' The cylinder number is treated as a door number. An unknown
                                    ' door throws, but only a warning is logged, so the import
                                    ' goes on.
                                    AssignSelfToTuer(ZylNr)
                                Catch ex As Exception
                                    LogHandler.LogWarn(Me.GetType, String.Format("Zu TürNR {0} konnte keine ID gefunden werden. Zylinder {1} wird zu dieser nicht zugewiesen.", ZylNr, ZylNr))
                                End Try
                            End If
                        Else
                            'alle Türnummern vom Zylinder
                            Dim rngTueren = zylSheet.Cells(6, 1, zylSheet.Dimension.End.Row, 1)
                            ' The range is column A from row 6 to the last used row of the
                            ' cylinder's sheet; each non-empty cell is one door number.
                            For Each c In rngTueren
                                If c.Value IsNot Nothing Then
                                    Try
                                        ' Each door has its own Try, so one unknown door number is
                                        ' skipped with a warning and the rest are still assigned.
                                        insert_zuweisung_zylinder_tuer(ZylNr, c.Value.ToString)
                                    Catch ex As Exception
                                        LogHandler.LogWarn(Me.GetType, String.Format("Zu TürNR {0} konnte keine ID gefunden werden. Zylinder {1} wird zu dieser nicht zugewiesen.", c.Value.ToString, ZylNr))
                                    End Try
                                End If
                            Next
                        End If


                    Next
                    ' The commit sits inside the Using, after the last cylinder column has been
                    ' handled.
                    ds.CommitTransaction()

                End Using
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(String), "Fehler beim IT-Datenimport", ex)
            Me.ds.RollbackTransaction()
        End Try

        ' Closed is returned after success and after a rollback alike, so the status does not show
        ' whether the import worked.
        Return ActivityExecutionStatus.Closed
    End Function
    ''' <summary>
    ''' Uses the cylinder number as the door number; the lookup in insert_zuweisung_zylinder_tuer
    ''' also tries it with an "I" prefix.
    ''' </summary>
    Private Sub AssignSelfToTuer(ZylNr As String)
        insert_zuweisung_zylinder_tuer(ZylNr, ZylNr)
    End Sub
    Private Sub AssignAllTuerenToZylinder(ZylNr As String)
        ' Adds one assignment row per distinct tuer_id; each insert logs its own failure and the
        ' loop continues.
        Dim t = ds.RunQuery("Select distinct tuer_id from qrr_tuer")
        For Each tr In t.Rows
            insert_zuweisung_zylinder_tuerID(ZylNr, tr("tuer_id"))
        Next
    End Sub

    ''' <summary>
    ''' Writes one column's marks with a single SqlBulkCopy on ds's connection inside tran; an empty
    ''' list returns before anything is opened.
    ''' </summary>
    Private Sub insert_zuweisungen(zuweisungen As IEnumerable(Of Zuweisung), tran As Data.Common.DbTransaction)
        If (zuweisungen.Count < 1) Then Exit Sub
        Try
            ' The casts need ds.Connection to be a SqlConnection and tran a SqlTransaction; if
            ' not, the cast throws and is rethrown below.
            Using sqlsc As New SqlBulkCopy(CType(ds.Connection, SqlConnection), SqlBulkCopyOptions.Default, CType(tran, SqlTransaction))
            Dim dt As New DataTable
            For Each col In {"SCHLUESSEL_NR", "ZYLINDER_NR"}
                dt.Columns.Add(col, GetType(String))
            Next
            dt.Columns.Add("ANLAGEN_ID", GetType(Integer))
            ' The columns are added first so that NewRow gets the schema; CopyToDataTable then
            ' builds a new table from the projected rows. The count check above keeps this from
            ' running on an empty list.
            dt = zuweisungen.Select(Function(zuw) As DataRow
                                        Dim newRow = dt.NewRow
                                        newRow.Item("SCHLUESSEL_NR") = zuw.KeyNR
                                        newRow.Item("ZYLINDER_NR") = zuw.ZylNR
                                        newRow.Item("ANLAGEN_ID") = zuw.Anlage
                                        Return newRow
                                    End Function).CopyToDataTable


            ' No column mappings are set, so SqlBulkCopy matches the columns by position: the
            ' target table's first three columns must be key number, cylinder number and system
            ' id, in that order.
            sqlsc.DestinationTableName = "t_schlm_zuweisung_zylinder"
            sqlsc.WriteToServer(dt)
            End Using

        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Speichern der Zuweisung(Schlüssel/Zylinder) ", ex)
            ' Rethrown after logging so that Execute rolls back the whole run.
            Throw
        End Try

    End Sub

    Private Sub CreateSchluessel(KeyNr As String, KeyName As String, KeyAnzahl As Integer, m_SAId As Integer, m_HerstellerId As Integer, PNR As String)
        ' Key creation errors are logged and swallowed inside insert_schluessel, so the person
        ' assignment below still runs.
        insert_schluessel(KeyNr, KeyName, KeyAnzahl, m_SAId, m_HerstellerId, "")
        AssignKeyToPerson(KeyNr, PNR, Now(), m_SAId)
    End Sub

    ''' <summary>
    ''' Finds the person by personnel number: first as an external number, then by the last six
    ''' characters of the internal one. It inserts one row dated with datum, or logs a warning and
    ''' returns when no person is found.
    ''' </summary>
    Private Sub AssignKeyToPerson(KeyNr As String, PNR As String, datum As DateTime, AnlNr As Integer)

        If FMCommon.IsSomething(PNR) = False Then
            LogHandler.LogWarn(Me.GetType, $"Schlüssel {KeyNr} hat keine Personalnummer hinterlegt. Wird nicht zugewiesen.")
            Exit Sub
        End If

        Dim pNrO = ds.GetValue("select pnr from t_fms_person where pnrextern = @pnrextern", ds.GetNewParameter("pnrextern", PNR))
        If FMCommon.IsSomething(pNrO) = False Then
            'Interne PNR sind eeigentlich nur deln letzten 6 Stellen
            'wir verwenden aber auch noch alle 8 bzw 10
            Dim pNrIntern = ds.GetValue("select pnr from t_fms_person where right(pnr,6) = @pnr", ds.GetNewParameter("pnr", PNR.Substring(2)))
            If (FMCommon.IsSomething(pNrIntern) = False) Then
                LogHandler.LogWarn(Me.GetType, $"Schlüssel {KeyNr}: PNR {PNR} wurde nicht gefunden. Wird nicht zugewiesen.")
                Exit Sub
            Else
                LogHandler.LogWarn(Me.GetType, $"Habe interne PNR für Schlüssel {KeyNr} gefunden: {pNrIntern} wegen {PNR.Substring(2)}")
                pNrO = pNrIntern.ToString
            End If
        End If
        ' Insert errors are not caught here, so they pass through CreateSchluessel into Execute
        ' and roll back the run.
        Dim imn = New InsertUpateManager(ds, "T_SCHLM_ZUWEISUNG_PERSONAL")
        imn.AddDataParameter("SCHLUESSEL_NR", KeyNr)
        imn.AddDataParameter("PERSONAL_ID", pNrO)
        imn.AddDataParameter("DATUM", datum)
        imn.AddDataParameter("ANLAGEN_ID", AnlNr)
        imn.PerformInsert()
    End Sub


    ''' <summary>
    ''' ZylAnzahl is a string placed unquoted into the SQL, so it must be numeric text; Execute
    ''' passes the Integer 1, which becomes "1". Errors are logged and swallowed, and the history
    ''' row is written only after the insert succeeded.
    ''' </summary>
    Private Sub insert_zylinder(ZylNr As String, ZylName As String, ZylAnzahl As String, zylArt As String, zylSystem As String, zylLaenge As String)
        Try
            Dim cmd = "insert into t_schlm_zylinder(zylinder_nr,zyl_name,zyl_anzahl,anlagen_id,zylinderart,hersteller_id,ZYLINDERSYSTEM,ZYLINDERLAENGE)"
            cmd = cmd & " values('" & SqlText(ZylNr) & "','" & SqlText(ZylName) & "'," & ZylAnzahl & "," & CInt(SAId) & ",'" & SqlText(zylArt) & "'," & CInt(HerstellerId) & ",'" & SqlText(zylSystem) & "','" & SqlText(zylLaenge) & "')"
            ds.ExcecuteNonQuery(cmd)
            InsertHistorieErweitert(ds, SAId, "Zylinder", "Neu", ZylNr, "", "", "")
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Speichern des Zylinders! ", ex)
        End Try

    End Sub

    Private Sub insert_schluessel(KeyNr As String, KeyName As String, KeyAnzahl As Integer, m_SAId As Integer, m_HerstellerId As Integer, Art As String)
        Try
            ' Values go into the SQL as literals; the text fields pass through SqlText so that
            ' quotes inside them are doubled.
            Dim cmd = "insert into t_schlm_schluessel(schluessel_nr,schl_name,schl_anzahl,anlagen_id,hersteller_id,art) values('" & SqlText(KeyNr) & "','" & SqlText(KeyName) & "'," & KeyAnzahl & "," & m_SAId & "," & m_HerstellerId & ",'" & SqlText(Art) & "')"
            ds.ExcecuteNonQuery(cmd)
            InsertHistorieErweitert(ds, m_SAId, "Schlüssel", "Neu", "", KeyNr, "", "")
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Speichern des Schlüssel! ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one extended history row with creator id 0 and the current time. It is shared, so it
    ''' takes the data source as an argument, and any error is only logged.
    ''' </summary>
    Private Shared Sub InsertHistorieErweitert(ds As XMLStructure.TORTERIODataSource, SAID As Integer, Aktion As String, Aktion2 As String, Zylindernr As String, Schluesselnr As String, TuerFensterID As String, PNR As String)
        Try
            Dim imn = New InsertUpateManager(ds, "t_schlm_Historie_Erweitert")
            imn.AddDataParameter("AnlagenID", SAID)
            imn.AddDataParameter("Zylindernr", Zylindernr)
            imn.AddDataParameter("schluesselnr", Schluesselnr)
            imn.AddDataParameter("rkvid", TuerFensterID)
            imn.AddDataParameter("pnr", PNR)
            imn.AddDataParameter("aktion", Aktion)
            imn.AddDataParameter("aktion2", Aktion2)
            imn.AddDataParameter("CRUID", 0)
            imn.AddDataParameter("CRDAT", Now())
            imn.PerformInsert()
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Eintrag in die Historietabelle(erweitert): ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when el contains a single quote, after logging; Nothing counts as
    ''' acceptable, and tbFeld is not read.
    ''' </summary>
    Private Shared Function sonderzeichen(el As String, tbFeld As String) As Boolean
        If el Is Nothing Then

            Return True
        Else
            If el.Contains("'") Then

                LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: darf keine Sonderzeichen beinhalten!")

                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal; O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Runs in one Try: if one delete fails, the remaining ones are skipped and the error is
    ''' logged and passed on. The history tables are cleared too, so afterwards they hold only this
    ''' run's entries.
    ''' </summary>
    Private Sub delete_SA()
        Try
            ' CInt(SAId) is evaluated for each statement, so a non-numeric SAId makes the first
            ' delete throw and nothing is deleted.
            Dim cmd = "delete from t_schlm_schluessel where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from t_schlm_zylinder where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from t_schlm_zuweisung_zylinder where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from t_schlm_zuweisung_personal where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from t_schlm_historie_erweitert where anlagenid=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from t_schlm_historie where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
            cmd = "delete from T_SCHLM_ZUWEISUNG_TUER_SONST where anlagen_id=" & CInt(SAId)
            ds.ExcecuteNonQuery(cmd)
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Löschen der Schließanlage: ", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns RKV_ID only when exactly one door matches; no match, several matches or a query
    ''' error all give an empty string.
    ''' </summary>
    Private Function GetTuerId(KeyNr As String) As String
        Try
            Dim cmd = "SELECT RKV_ID,TUERNUMMER FROM RKV.QRR_TUER WHERE TUERNUMMER = '" & SqlText(KeyNr) & "'"
            Dim dt As Data.DataTable = ds.RunQuery(cmd)
            If dt IsNot Nothing Then
                If dt.Rows.Count = 1 Then
                    Return dt.Rows(0).Item("RKV_ID")
                End If
            End If
            Return ""
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Speichern des Schlüssel! ", ex)
            Return ""
        End Try
    End Function

    Private Sub insert_zuweisung_zylinder_tuer(ZylNr As String, Tuer As String)
        ' Matches the door number as given or with an "I" in front, so "100" finds tuernummer
        ' "100" or "I100"; when nothing is found it throws so that the callers can log a warning.
        Dim tid = ds.GetValue("select tuer_id from qrr_tuer where tuernummer = @tuer or tuernummer = 'I' + @tuer", ds.GetNewParameter("tuer", Tuer))
        If FMCommon.IsSomething(tid) = False Then
            Throw New System.Exception($"Die Tür {Tuer} konnte nicht gefunden werden.")
        Else
            insert_zuweisung_zylinder_tuerID(ZylNr, tid)
        End If
    End Sub
    ''' <summary>
    ''' The system id is written as a quoted literal; insert errors are logged and swallowed here,
    ''' so the callers' Try blocks never see them.
    ''' </summary>
    Private Sub insert_zuweisung_zylinder_tuerID(ZylNr As String, TuerId As String)
        Try
            Dim cmd As String
            cmd = "insert into dbo.T_SCHLM_ZUWEISUNG_TUER_SONST(ZYLINDER_NR,TUER_ID,ANLAGEN_ID)"
            cmd = cmd & " values('" & SqlText(ZylNr) & "','" & SqlText(TuerId) & "','" & CInt(SAId) & "')"
            ds.ExcecuteNonQuery(cmd)
        Catch ex As Exception
            LogHandler.LogError(GetType(Schluessel_Import), "Schluessel_Import: Fehler beim Speichern der Zuweisung! ", ex)
        End Try
    End Sub

End Class
