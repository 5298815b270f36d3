' Stand-in for the host platform's work order layer (TORTERIO.BLL.FMAuftragsverwaltung). Orders are
' rows of ATV_Auftrag (read with typed columns), their assignments rows of ATV_Auftrag_Zuw (AuftragID,
' AssignID, IDType, Key, Value), states rows of ATV_Status (StatusNum, Bezeichnung, ClosedState,
' TechClosedState, BusinessClosedState), categories rows of ATV_Kategorie (ID, Kategorie), order
' mails rows of ATV_MailSend (ID, AtvId, SendDate, MailId, AnswerId), contractors rows of
' T_FIRMENVERWALTUNG (AUTOID, FIRMA, EMAIL), assigned elements rows of ATV_AUFTRAG_HID (AT_ID, HID).
' Reads pick their rows in VB from the tables the data source answers with; writes are parameterised
' statements through the data source. Sub-order numbers continue from the highest in the data
' (orders saved before included). (Head numbers and SaveAuftrag: FMAuftragsverwaltung.Orders.vb;
' GetAuftragFromID and GetStatusByNum: FMAuftragsverwaltung.Rueckmeldung.vb.)
Imports System.IO
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMAuftragsverwaltung

        Private Shared ReadOnly OrderColumns As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
            {"ID", GetType(Integer)}, {"Auftragsnummer", GetType(String)}, {"Kurztitel", GetType(String)}, {"Langtitel", GetType(String)},
            {"Bemerkung", GetType(String)}, {"Standort", GetType(String)}, {"Kategorie", GetType(String)}, {"StatusNum", GetType(Integer)},
            {"StatusBem", GetType(String)}, {"TechBemerkung", GetType(String)}, {"Erledigungsdatum", GetType(Date)}, {"Beginndatum", GetType(Date)},
            {"Ausfuehrende", GetType(String)}, {"Auftraggeber", GetType(String)}, {"Bearbeiter", GetType(String)}, {"Firma", GetType(Integer)},
            {"FirmaAnsprechId", GetType(Integer)}, {"FirmaPostId", GetType(Integer)}, {"ParentID", GetType(Integer)}, {"IsPos", GetType(Boolean)},
            {"IsSammelAuftrag", GetType(Boolean)}, {"Bereich", GetType(Integer)}, {"Anlage", GetType(String)}, {"GenTyp", GetType(String)},
            {"Dienststelle", GetType(String)}, {"Kostenstelle", GetType(String)}, {"Antragnr", GetType(String)}, {"gendat", GetType(Date)},
            {"Typ", GetType(String)}, {"CHUID", GetType(Integer)}, {"CRUID", GetType(Integer)}}

        ' ---- reading orders ----
        ''' <summary>ATV_Auftrag as the query answers it, with the order columns typed.</summary>
        Private Shared Function Orders(ds As TORTERIODataSource, sql As String, ParamArray params As Common.DbParameter()) As DataTable
            Dim src As DataTable = ds.RunQuery(sql, params)
            Dim t As New DataTable("ATV_Auftrag")
            For Each kv In OrderColumns
                ' A column whose data do not all read as its type (e.g. a Firma "F-3") stays text.
                Dim typed As Boolean = Not src.Columns.Contains(kv.Key) OrElse src.Rows.Cast(Of DataRow)().All(Function(r) Fits(r(kv.Key), kv.Value))
                t.Columns.Add(kv.Key, If(typed, kv.Value, GetType(String)))
                If typed AndAlso kv.Value Is GetType(Boolean) Then t.Columns(kv.Key).DefaultValue = False
            Next
            For Each c As DataColumn In src.Columns
                If Not t.Columns.Contains(c.ColumnName) Then t.Columns.Add(c.ColumnName, c.DataType)
            Next
            For Each r As DataRow In src.Rows
                Dim n As DataRow = t.NewRow()
                For Each c As DataColumn In src.Columns
                    Dim v As Object = r(c)
                    If IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v) = "" AndAlso t.Columns(c.ColumnName).DataType IsNot GetType(String)) Then Continue For
                    n(c.ColumnName) = v
                Next
                t.Rows.Add(n)
            Next
            t.AcceptChanges()
            Return t
        End Function

        Private Shared Function Fits(v As Object, type As Type) As Boolean
            If IsDBNull(v) OrElse Convert.ToString(v) = "" OrElse type Is GetType(String) Then Return True
            Try
                Convert.ChangeType(v, type, Globalization.CultureInfo.CurrentCulture)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function ToInt(v As Object) As Integer
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Return CInt(Val(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Private Shared Function Same(a As Object, b As Object) As Boolean
            Return String.Equals(Convert.ToString(a).Trim(), Convert.ToString(b).Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function GetAuftragsNummerFromID(ds As TORTERIODataSource, id As Integer) As Object
            Dim v As DataRowView = GetAuftragFromID(ds, id)
            Return If(v Is Nothing, Nothing, v("Auftragsnummer"))
        End Function

        ''' <summary>Sub-orders (isPos False) or positions (isPos True) of order id, of area bereich
        ''' unless 0; with no id, all orders of the area. filter is a condition on the order columns
        ''' ("auftrag." prefixes allowed).</summary>
        Public Shared Function GetAuftraege(ds As TORTERIODataSource, id As Object, isPos As Boolean, s1 As String, s2 As String, b1 As Boolean, bereich As Object,
                                            Optional b2 As Boolean = False, Optional filter As String = "", Optional b3 As Boolean = False, Optional top As Integer = -1,
                                            Optional b4 As Boolean = False, Optional b5 As Boolean = False, Optional i1 As Integer = 0) As DataTable
            Return Orders(ds, "SELECT auftrag.* FROM ATV_Auftrag auftrag WHERE (@id='' OR auftrag.ParentID=@id AND ISNULL(auftrag.IsPos, 0)=@ispos) AND (ISNULL(@bereich, 0)=0 OR auftrag.Bereich=@bereich)" &
                          If(String.IsNullOrEmpty(filter), "", " AND " & filter),
                          ds.GetNewParameter("@id", If(id, "")), ds.GetNewParameter("@ispos", isPos), ds.GetNewParameter("@bereich", bereich))
        End Function

        ' ---- creating and saving ----
        ''' <summary>The next number of a sub-order of parentId: the parent's number with ".n"; a head
        ''' order number for no parent.</summary>
        Public Shared Function NextAuftragsNr(ds As TORTERIODataSource, parentId As Integer) As String
            If parentId <= 0 Then Return NextAuftragsNr(ds)
            Dim parentNr As String = Convert.ToString(GetAuftragsNummerFromID(ds, parentId))
            Dim prefix As String = If(parentNr = "", parentId.ToString(), parentNr) & "."
            Dim t As DataTable = ds.RunQuery("SELECT Auftragsnummer FROM ATV_Auftrag WHERE Auftragsnummer LIKE @prefix", ds.GetNewParameter("@prefix", prefix & "%"))
            Dim highest As Integer = 0
            If t.Columns.Contains("Auftragsnummer") Then
                For Each r As DataRow In t.Rows
                    Dim nr As String = Convert.ToString(r("Auftragsnummer")), n As Integer
                    If nr.StartsWith(prefix) AndAlso Integer.TryParse(nr.Substring(prefix.Length), n) Then highest = Math.Max(highest, n)
                Next
            End If
            Return prefix & (highest + 1).ToString()
        End Function

        ''' <summary>A new head order row (status 10) carrying the next order number.</summary>
        Public Shared Function GetNextAuftrag(ds As TORTERIODataSource) As DataRow
            Dim t As DataTable = Orders(ds, "SELECT TOP 0 * FROM ATV_Auftrag")
            t.Clear()
            Dim r As DataRow = t.NewRow()
            r("Auftragsnummer") = NextAuftragsNr(ds)
            r("StatusNum") = 10
            t.Rows.Add(r)
            Return r
        End Function

        ''' <summary>A new position row under order parentId.</summary>
        Public Shared Function GetNextPos(ds As TORTERIODataSource, parentId As Integer) As DataRow
            Dim r As DataRow = GetNextAuftrag(ds)
            r("Auftragsnummer") = NextAuftragsNr(ds, parentId)
            r("ParentID") = parentId
            r("IsPos") = True
            Return r
        End Function

        ''' <summary>SaveAuftrag without telling the process manager; the stand-in's SaveAuftrag raises
        ''' no event either, so this saves the same way.</summary>
        Public Shared Function SaveAuftragIgnorePM(ds As TORTERIODataSource, row As DataRow, userId As Integer) As Integer
            Return SaveAuftrag(ds, row, userId)
        End Function

        Public Shared Sub UpdateAuftragStatus(ds As TORTERIODataSource, id As Integer, statusNum As Integer, userId As Object)
            ds.ExcecuteNonQuery("UPDATE ATV_Auftrag SET StatusNum=@statusnum, CHUID=@chuid, CHDAT=@chdat WHERE ID=@id",
                                ds.GetNewParameter("@statusnum", statusNum), ds.GetNewParameter("@chuid", ToInt(userId)),
                                ds.GetNewParameter("@chdat", Date.Now), ds.GetNewParameter("@id", id))
        End Sub

        ' ---- assignments ----
        Private Shared Function Assignments(ds As TORTERIODataSource, sql As String, ParamArray params As Common.DbParameter()) As IEnumerable(Of DataRow)
            Dim t As DataTable = ds.RunQuery(sql, params)
            If Not {"AuftragID", "Key", "Value"}.All(Function(c) t.Columns.Contains(c)) Then Return New DataRow() {}
            Return t.Rows.Cast(Of DataRow)()
        End Function

        ''' <summary>The orders assigned to maintenance instance mtId (key MTID): column AuftragID.</summary>
        Public Shared Function GetAssignedAuftrag(ds As TORTERIODataSource, mtId As Integer) As DataTable
            Dim result As New DataTable("ATV_Auftrag_Zuw")
            result.Columns.Add("AuftragID", GetType(Integer))
            For Each r In Assignments(ds, "SELECT AuftragID, [Key], [Value] FROM ATV_Auftrag_Zuw WHERE [Key]='MTID' AND [Value]=@value", ds.GetNewParameter("@value", mtId.ToString()))
                If Same(r("Key"), "MTID") AndAlso Same(r("Value"), mtId) Then result.Rows.Add(ToInt(r("AuftragID")))
            Next
            Return result
        End Function

        ''' <summary>The element (HID) assigned to order id (ATV_AUFTRAG_HID), or "".</summary>
        Public Shared Function GetAssignedHID(ds As TORTERIODataSource, id As Integer) As Object
            Dim t As DataTable = ds.RunQuery("SELECT AT_ID, HID FROM ATV_AUFTRAG_HID WHERE AT_ID=@atid", ds.GetNewParameter("@atid", id))
            Dim r As DataRow = If(t.Columns.Contains("AT_ID") AndAlso t.Columns.Contains("HID"), t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("AT_ID"), id)), Nothing)
            Return If(r Is Nothing, "", Convert.ToString(r("HID")))
        End Function

        Public Shared Sub Assign(ds As TORTERIODataSource, id As Integer, assignId As String, idType As String, key As String, value As String)
            ds.ExcecuteNonQuery("INSERT INTO ATV_Auftrag_Zuw (AuftragID, AssignID, IDType, [Key], [Value]) VALUES (@id, @assignid, @idtype, @key, @value)",
                                ds.GetNewParameter("@id", id), ds.GetNewParameter("@assignid", If(assignId, "")), ds.GetNewParameter("@idtype", If(idType, "")),
                                ds.GetNewParameter("@key", If(key, "")), ds.GetNewParameter("@value", If(value, "")))
        End Sub

        ' ---- states and categories ----
        Private Shared Function StatusRow(ds As TORTERIODataSource, statusNum As Object) As DataRow
            Dim t As DataTable = ds.RunQuery("SELECT StatusNum, Bezeichnung, ClosedState, TechClosedState, BusinessClosedState FROM ATV_Status WHERE StatusNum=@statusnum", ds.GetNewParameter("@statusnum", ToInt(statusNum)))
            If Not t.Columns.Contains("StatusNum") Then Return Nothing
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) ToInt(r("StatusNum")) = ToInt(statusNum))
        End Function

        Private Shared Function Flag(ds As TORTERIODataSource, statusNum As Object, column As String) As Boolean
            Dim r As DataRow = StatusRow(ds, statusNum)
            Return r IsNot Nothing AndAlso r.Table.Columns.Contains(column) AndAlso FMCommon.IsTrue(r(column))
        End Function

        Public Shared Function IsClosedState(ds As TORTERIODataSource, statusNum As Object) As Boolean
            Return Flag(ds, statusNum, "ClosedState")
        End Function

        Public Shared Function IsTechnicallyClosedState(ds As TORTERIODataSource, statusNum As Object) As Boolean
            Return Flag(ds, statusNum, "TechClosedState")
        End Function

        Public Shared Function IsBusinessClosedState(ds As TORTERIODataSource, statusNum As Object) As Boolean
            Return Flag(ds, statusNum, "BusinessClosedState")
        End Function

        Public Shared Function GetKategorien(ds As TORTERIODataSource) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT ID, Kategorie FROM ATV_Kategorie ORDER BY Kategorie")
            For Each c In {"ID", "Kategorie"}
                If Not t.Columns.Contains(c) Then t.Columns.Add(c)
            Next
            Return t
        End Function

        ''' <summary>The name of category id, or DBNull.</summary>
        Public Shared Function GetKatByID(ds As TORTERIODataSource, id As Object) As Object
            Dim r As DataRow = GetKategorien(ds).Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("ID"), id))
            Return If(r Is Nothing, DBNull.Value, r("Kategorie"))
        End Function

        ''' <summary>The ID of the category named like the maintenance definition, or DBNull.</summary>
        Public Shared Function CheckPosKategorie(ds As TORTERIODataSource, definitionName As String) As Object
            Dim r As DataRow = GetKategorien(ds).Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("Kategorie"), definitionName))
            Return If(r Is Nothing, DBNull.Value, r("ID"))
        End Function

        ' ---- order mails to contractors ----
        ''' <summary>Open orders of the area with a contractor and no mail sent yet: ID,
        ''' Auftragsnummer, Email (the contractor's, with processors and executors when asked);
        ''' sub-orders of collective orders left out when asked.</summary>
        Public Shared Function SelectAuftrageToMail(ds As TORTERIODataSource, bereich As Integer, includeBearbeiterAndAusfuehrende As Boolean, ignoreSammelSubAuftraege As Boolean) As DataTable
            Dim rows As DataTable = Orders(ds, "SELECT a.* FROM ATV_Auftrag a WHERE a.Bereich=@bereich AND a.Firma IS NOT NULL", ds.GetNewParameter("@bereich", bereich))
            Dim firms As DataTable = ds.RunQuery("SELECT AUTOID, FIRMA, EMAIL FROM T_FIRMENVERWALTUNG")
            Dim sent As DataTable = ds.RunQuery("SELECT AtvId FROM ATV_MailSend")
            Dim result As New DataTable("ATV_Auftrag")
            result.Columns.Add("ID", GetType(Integer))
            result.Columns.Add("Auftragsnummer")
            result.Columns.Add("Email")
            For Each o As DataRow In rows.Rows
                If ToInt(o("Bereich")) <> bereich OrElse IsDBNull(o("Firma")) OrElse IsClosedState(ds, o("StatusNum")) Then Continue For
                If sent.Columns.Contains("AtvId") AndAlso sent.Rows.Cast(Of DataRow)().Any(Function(s) Same(s("AtvId"), o("ID"))) Then Continue For
                If ignoreSammelSubAuftraege AndAlso Not IsDBNull(o("ParentID")) AndAlso Orders(ds, "SELECT a.* FROM ATV_Auftrag a WHERE a.ID=@id", ds.GetNewParameter("@id", o("ParentID"))).Rows.Cast(Of DataRow)().Any(Function(p) CBool(p("IsSammelAuftrag"))) Then Continue For
                Dim firm As DataRow = If(firms.Columns.Contains("AUTOID"), firms.Rows.Cast(Of DataRow)().FirstOrDefault(Function(f) Same(f("AUTOID"), o("Firma"))), Nothing)
                Dim mails As New List(Of String)
                If firm IsNot Nothing AndAlso firm.Table.Columns.Contains("EMAIL") Then mails.Add(Convert.ToString(firm("EMAIL")))
                If includeBearbeiterAndAusfuehrende Then
                    mails.Add(FMCommon.GetEmailFromPNR(ds, Convert.ToString(o("Bearbeiter"))))
                    mails.Add(FMCommon.GetEmailFromPNR(ds, Convert.ToString(o("Ausfuehrende"))))
                End If
                result.Rows.Add(o("ID"), o("Auftragsnummer"), String.Join(";", mails.Where(Function(m) Not String.IsNullOrEmpty(m))))
            Next
            Return result
        End Function

        ''' <summary>Orders of the area in state statusNum: ID and atvid (their mail record, or DBNull).</summary>
        Public Shared Function SelectAuftrageToMailReSend(ds As TORTERIODataSource, bereich As Integer, statusNum As Integer) As DataTable
            Dim rows As DataTable = Orders(ds, "SELECT a.* FROM ATV_Auftrag a WHERE a.Bereich=@bereich AND a.StatusNum=@statusnum", ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@statusnum", statusNum))
            Dim sent As DataTable = ds.RunQuery("SELECT ID, AtvId FROM ATV_MailSend")
            Dim result As New DataTable("ATV_Auftrag")
            result.Columns.Add("ID", GetType(Integer))
            result.Columns.Add("atvid", GetType(Object))
            For Each o As DataRow In rows.Rows
                If ToInt(o("Bereich")) <> bereich OrElse ToInt(o("StatusNum")) <> statusNum Then Continue For
                Dim s As DataRow = If(sent.Columns.Contains("AtvId"), sent.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) Same(x("AtvId"), o("ID"))), Nothing)
                result.Rows.Add(o("ID"), If(s Is Nothing, DBNull.Value, s("ID")))
            Next
            Return result
        End Function

        Public Shared Sub InsertAtvMailSend(ds As TORTERIODataSource, atvId As Integer, sendDate As Date, mailId As Integer, answerId As Guid)
            ds.ExcecuteNonQuery("INSERT INTO ATV_MailSend (AtvId, SendDate, MailId, AnswerId) VALUES (@atvid, @senddate, @mailid, @answerid)",
                                ds.GetNewParameter("@atvid", atvId), ds.GetNewParameter("@senddate", sendDate),
                                ds.GetNewParameter("@mailid", mailId), ds.GetNewParameter("@answerid", answerId))
        End Sub

        Public Shared Sub DeleteAtvMailSend(ds As TORTERIODataSource, atvId As Integer)
            ds.ExcecuteNonQuery("DELETE FROM ATV_MailSend WHERE AtvId=@atvid", ds.GetNewParameter("@atvid", atvId))
        End Sub

        ' ---- reports ----
        ''' <summary>Writes the instruction report of order id into reportsPath (which must hold the
        ''' layout Unterweisung.rpt) and files it as a document of the order.</summary>
        Public Shared Sub CreateReportUnterweisungAndAppendAsDocument(ds As TORTERIODataSource, reportsPath As String, id As Integer)
            Dim nr As String = Convert.ToString(GetAuftragsNummerFromID(ds, id))
            Dim template As String = Path.Combine(reportsPath, "Unterweisung.rpt")
            If Not File.Exists(template) Then Throw New FileNotFoundException("Report template not found", template)
            log4net.LogManager.GetLogger(GetType(FMAuftragsverwaltung)).Info(String.Format("Report {0} for order {1} ({2})", template, id, nr))
            Dim report As String = WriteReport(ds, reportsPath, "Unterweisung_" & nr, id, "Unterweisung", "Vorlage: " & template)
            ds.ExcecuteNonQuery("INSERT INTO ixDoc (NAME, Label, Path, Ext, KEY_TYPE, KEY_VALUE, CRDAT) VALUES (@name, @label, @path, @ext, @keytype, @keyvalue, @crdat)",
                                ds.GetNewParameter("@name", "Unterweisung_" & nr), ds.GetNewParameter("@label", "Unterweisung"), ds.GetNewParameter("@path", report),
                                ds.GetNewParameter("@ext", "txt"), ds.GetNewParameter("@keytype", "AuftragsNummer"), ds.GetNewParameter("@keyvalue", nr),
                                ds.GetNewParameter("@crdat", Date.Now))
        End Sub
    End Class

End Namespace
