' Stand-in for the host platform's TORTERIO.XMLStructure.TORTERIODataSource and TORTERIOSqlServerDS
' (SQL Server data access). No database engine runs here: the "database" is a DataSet read once
' with DataSet.ReadXml from <server>/<database>.xml (relative to the working folder; no file = empty
' database) and kept in memory for the process, shared by every data source object on that file and
' never written back. A statement is run on those tables by TableStatement (below): a query reads
' the table it names (schema prefix and brackets dropped, case ignored), its joins, sub-queries and
' WITH tables, keeps the rows that meet its WHERE and computes its select items, with DISTINCT,
' GROUP BY, COUNT/MAX/MIN/SUM, ORDER BY and TOP; IF EXISTS; INSERT, UPDATE and DELETE change the
' rows; a rollback drops what changed since BeginTransaction. A
' statement it can't read answers with the whole table (1 for a non-query). Every statement is
' logged through log4net (INFO) with its parameters.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace TORTERIO.XMLStructure

    Public MustInherit Class TORTERIODataSource

        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(TORTERIODataSource))
        Private Const NamePart As String = "(?:\[(?:[^\]]|\]\])+\]|[A-Za-z_#@][\w#@$]*)"
        Private Const NameChain As String = NamePart & "(?:\s*\.+\s*" & NamePart & ")*"
        Private Shared ReadOnly FromName As New Regex("\bFROM\s+(" & NameChain & ")", RegexOptions.IgnoreCase)
        Private Shared ReadOnly DboFunctionName As New Regex("\bdbo\s*\.\s*(" & NamePart & ")\s*\(", RegexOptions.IgnoreCase)
        Private Shared ReadOnly FunctionName As New Regex("^\s*SELECT\s+(" & NameChain & ")\s*\(", RegexOptions.IgnoreCase)
        Private Shared ReadOnly ProcName As New Regex("^\s*(?:EXEC(?:UTE)?\s+)?(" & NameChain & ")", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Parts As New Regex(NamePart)

        ''' <summary>The in-memory databases of the process, by the full path of their data file.</summary>
        Private Shared ReadOnly s_Databases As New Dictionary(Of String, DataSet)(StringComparer.Ordinal)
        Private m_Snapshot As DataSet
        Private m_HasTransaction As Boolean
        Private m_Open As Boolean

        ''' <summary>Command time-out in seconds (plain state).</summary>
        Public Property TimeOut As Integer = 30

        ''' <summary>Path of the XML file that holds this data source's tables.</summary>
        Protected MustOverride ReadOnly Property DataFile As String
        Public MustOverride ReadOnly Property Connection As DbConnection
        Public MustOverride Function GetNewParameter(name As String, value As Object) As DbParameter

        Public ReadOnly Property HasTransaction As Boolean
            Get
                Return m_HasTransaction
            End Get
        End Property

        ' ---- queries ----
        Public Function RunQuery(sql As String, ParamArray params As DbParameter()) As DataTable
            LogStatement(sql, params)
            SyncLock s_Databases
                Return If(Evaluate(Function(s) s.Query(sql), params), Answer(If(FirstMatch(FromName, sql), If(FirstMatch(DboFunctionName, sql), FirstMatch(FunctionName, sql)))))
            End SyncLock
        End Function

        Public Function RunQueryTimeOut(sql As String, timeout As Integer, ParamArray params As DbParameter()) As DataTable
            Return RunQuery(sql, params)
        End Function

        ''' <summary>
        ''' The first row's value of the first column the statement selects (the answer's first
        ''' column where the table lacks that column), or Nothing.
        ''' </summary>
        Public Function GetValue(sql As String, ParamArray params As DbParameter()) As Object
            Dim t As DataTable = RunQuery(sql, params)
            Dim selected As Match = SelectedColumn.Match(If(sql, ""))
            If selected.Success AndAlso t.Columns.Contains(LastPart(selected.Groups(1).Value)) Then Return CellOf(t, t.Columns(LastPart(selected.Groups(1).Value)).Ordinal)
            Return CellOf(t, 0)
        End Function

        Private Shared ReadOnly SelectedColumn As New Regex("^\s*SELECT\s+(?:DISTINCT\s+)?(?:TOP\s*\(?\s*\d+\s*\)?\s+)?((?:\[[^\]]+\]|\w+)(?:\.(?:\[[^\]]+\]|\w+))*)\s*(?:,|\s+FROM\b|\s+AS\b|$)", RegexOptions.IgnoreCase)

        ''' <summary>The given column of the first row of the answer; throws when there is no row.</summary>
        Public Function GetValue(sql As String, column As Integer) As Object
            Return RunQuery(sql).Rows(0)(column)
        End Function

        Public Function GetFirstRow(sql As String, ParamArray params As DbParameter()) As DataRow
            Dim t As DataTable = RunQuery(sql, params)
            Return If(t.Rows.Count > 0, t.Rows(0), Nothing)
        End Function

        Public Function ExcecuteProcedureQuery(name As String, ParamArray params As DbParameter()) As DataTable
            LogStatement("EXEC " & name, params)
            SyncLock s_Databases
                Return If(Evaluate(Function(s) s.Procedure(FirstMatch(ProcName, name), If(params, New DbParameter() {})), params), Answer(FirstMatch(ProcName, name)))
            End SyncLock
        End Function

        Public Function ExcecuteProcedureQuerySetTimeOut(name As String, timeout As Integer, ParamArray params As DbParameter()) As DataTable
            Return ExcecuteProcedureQuery(name, params)
        End Function

        ' ---- non-queries: the rows changed ----
        Public Function ExcecuteNonQuery(sql As String, ParamArray params As DbParameter()) As Integer
            LogStatement(sql, params)
            SyncLock s_Databases
                Return If(Evaluate(Function(s) s.NonQuery(sql), params), 1)
            End SyncLock
        End Function

        Public Function ExcecuteProcedure(name As String, ParamArray params As DbParameter()) As Integer
            LogStatement("EXEC " & name, params)
            ' No procedure is run and no table changes: the count is always 1, where SQL Server
            ' would carry out the procedure's statements.
            Return 1
        End Function

        ' ---- plain state ----
        Public Function BeginTransaction() As DbTransaction
            LogStatement("BEGIN TRANSACTION", Nothing)
            SyncLock s_Databases
                m_Snapshot = Database.Copy()
            End SyncLock
            m_HasTransaction = True
            InTransaction = Me
            Return Nothing
        End Function

        ''' <summary>The data source whose transaction is open (the last begun): the bulk copy stand-in writes on it.</summary>
        Friend Shared Property InTransaction As TORTERIODataSource

        Public Sub CommitTransaction()
            LogStatement("COMMIT TRANSACTION", Nothing)
            m_Snapshot = Nothing
            m_HasTransaction = False
            If InTransaction Is Me Then InTransaction = Nothing
        End Sub

        Public Sub RollbackTransaction()
            LogStatement("ROLLBACK TRANSACTION", Nothing)
            SyncLock s_Databases
                ' The rollback puts back the whole database as it was at BeginTransaction,
                ' including changes made since then by any other data source on the same file.
                ' Those other data sources also saw this transaction's changes before it ended. On
                ' SQL Server a rollback undoes only its own transaction's changes, and other
                ' connections are kept from them by isolation.
                If m_Snapshot IsNot Nothing Then s_Databases(DatabaseKey) = m_Snapshot
            End SyncLock
            m_Snapshot = Nothing
            m_HasTransaction = False
            If InTransaction Is Me Then InTransaction = Nothing
        End Sub

        Public Function OpenConnection() As Boolean
            m_Open = True
            Return True
        End Function

        Public Sub CloseConnection()
            m_Open = False
        End Sub

        ' ---- helpers ----
        Private Shared Function CellOf(t As DataTable, column As Integer) As Object
            If t.Rows.Count = 0 OrElse column < 0 OrElse column >= t.Columns.Count Then Return Nothing
            Return t.Rows(0)(column)
        End Function

        ''' <summary>Last part of the first name the pattern finds, brackets dropped; Nothing if none.</summary>
        Private Shared Function FirstMatch(pattern As Regex, sql As String) As String
            Dim m As Match = pattern.Match(If(sql, ""))
            If Not m.Success Then Return Nothing
            Return LastPart(m.Groups(1).Value)
        End Function

        ''' <summary>The statement's answer, or Nothing when it can't be read (or fails) that way.</summary>
        Private Function Evaluate(Of T)(work As Func(Of TableStatement, T), params As DbParameter()) As T
            Try
                Return work(New TableStatement(Database, params))
            Catch ex As Exception
                Log.Debug("Statement not read: " & ex.Message)
                Return Nothing
            End Try
        End Function

        Friend Shared Function LastPart(name As String) As String
            Dim ps As MatchCollection = Parts.Matches(If(name, ""))
            If ps.Count = 0 Then Return If(name, "")
            Dim p As String = ps(ps.Count - 1).Value
            If p.StartsWith("[") Then p = p.Substring(1, p.Length - 2).Replace("]]", "]")
            Return p
        End Function

        Friend Function Answer(tableName As String) As DataTable
            If tableName Is Nothing Then Return New DataTable()
            For Each t As DataTable In Database.Tables
                If String.Equals(LastPart(t.TableName), tableName, StringComparison.OrdinalIgnoreCase) Then Return t.Copy()
            Next
            Return New DataTable(tableName)
        End Function

        Private ReadOnly Property DatabaseKey As String
            Get
                Return If(String.IsNullOrEmpty(DataFile), "", Path.GetFullPath(DataFile))
            End Get
        End Property

        Private ReadOnly Property Database As DataSet
            Get
                Dim data As DataSet = Nothing
                If Not s_Databases.TryGetValue(DatabaseKey, data) Then
                    data = New DataSet()
                    Dim file As String = DataFile
                    If Not String.IsNullOrEmpty(file) AndAlso IO.File.Exists(file) Then
                        data.ReadXml(file) ' XmlReadMode.Auto: inline schema if any, else inferred
                        Log.Debug(String.Format("Database {0}: {1} table(s)", file, data.Tables.Count))
                    Else
                        Log.Debug(String.Format("Database {0} not found: empty database", file))
                    End If
                    s_Databases(DatabaseKey) = data
                End If
                Return data
            End Get
        End Property

        Private Shared Sub LogStatement(sql As String, params As DbParameter())
            Dim line As String = "SQL: " & Regex.Replace(If(sql, ""), "\s*[\r\n]+\s*", " ").Trim()
            If params IsNot Nothing AndAlso params.Length > 0 Then
                line &= " | " & String.Join(", ", params.Where(Function(p) p IsNot Nothing).Select(Function(p) p.ParameterName & "=" & FormatValue(p.Value)))
            End If
            Log.Info(line)
        End Sub

        Private Shared Function FormatValue(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
            If TypeOf v Is DataTable Then Return String.Format("{0}({1} rows)", CType(v, DataTable).TableName, CType(v, DataTable).Rows.Count)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class TORTERIOSqlServerDS
        Inherits TORTERIODataSource

        Private ReadOnly m_Server As String
        Private ReadOnly m_Database As String
        Private m_Connection As SqlConnection

        ''' <summary>A full connection string; when set it replaces server, database and login.</summary>
        Public Property LocalDBConnStr As String
        Public Property MaxPoolSize As Integer = 100

        Public Sub New()
        End Sub

        Public Sub New(server As String, database As String)
            m_Server = server
            m_Database = database
        End Sub

        ''' <summary>The login is not checked.</summary>
        Public Sub New(server As String, database As String, user As String, password As String)
            Me.New(server, database)
        End Sub

        Protected Overrides ReadOnly Property DataFile As String
            Get
                Dim server As String = m_Server, database As String = m_Database
                If Not String.IsNullOrEmpty(LocalDBConnStr) Then
                    server = Nothing : database = Nothing
                    For Each part As String In LocalDBConnStr.Split(";"c)
                        Dim kv As String() = part.Split("="c)
                        If kv.Length < 2 Then Continue For
                        Select Case kv(0).Trim().ToLower()
                            Case "data source", "server" : server = kv(1).Trim()
                            Case "initial catalog", "database" : database = kv(1).Trim()
                        End Select
                    Next
                End If
                Return Path.Combine(If(server, "").Replace("\"c, Path.DirectorySeparatorChar), If(database, "") & ".xml")
            End Get
        End Property

        ''' <summary>A SqlConnection opened on the bulk-load stand-in (BulkLoadServer), whatever the settings say.</summary>
        Public Overrides ReadOnly Property Connection As DbConnection
            Get
                If m_Connection Is Nothing Then
                    m_Connection = New SqlConnection(BulkLoadServer.ConnectionString(Me))
                    m_Connection.Open()
                End If
                Return m_Connection
            End Get
        End Property

        Public Overrides Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function
    End Class

    ''' <summary>
    ''' Not a platform class: reads the statement forms that src/ sends (SELECT with its joins, WHERE,
    ''' select items, DISTINCT, TOP, ORDER BY, GROUP BY and COUNT/MAX/MIN/SUM; WITH; DECLARE;
    ''' INSERT ... VALUES; UPDATE ... SET ... WHERE;
    ''' DELETE; procedures and functions) and runs them on the in-memory tables. Nothing means the
    ''' statement could not be read this way.
    ''' </summary>
    Friend NotInheritable Class TableStatement

        Private Structure Token
            Public Kind As Char   ' n name (chain), s string, d number, p parameter, o operator
            Public Text As String ' a name chain's last part
            Public Qualifier As String ' the part before it (a table or alias), or Nothing
            Public Sub New(kind As Char, text As String)
                Me.Kind = kind : Me.Text = text
            End Sub
        End Structure

        ''' <summary>A value the statement holds but this reader can't work out.</summary>
        Private Shared ReadOnly Unreadable As New Object()
        Private Shared ReadOnly Aggregates As String() = {"COUNT", "MAX", "MIN", "SUM"}
        Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly German As New CultureInfo("de-DE")

        Private ReadOnly m_Db As DataSet
        Private m_Params As DbParameter()
        Private m_T As List(Of Token)
        Private ReadOnly m_SubQueries As New Dictionary(Of Integer, List(Of Object))
        ''' <summary>The names and aliases of the tables of the data file that the statement reads: a column they lack is unknown.</summary>
        Private ReadOnly m_Held As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The rows a query's ROW_NUMBER() numbers.</summary>
        Private m_Window As List(Of DataRow)
        ''' <summary>The common table expressions (WITH x AS (...)) of the statement, by name.</summary>
        Private ReadOnly m_Ctes As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(db As DataSet, params As DbParameter())
            m_Db = db
            m_Params = If(params, New DbParameter() {})
        End Sub

        ''' <summary>Runs every statement of the batch; the last SELECT's rows, or Nothing.</summary>
        Public Function Query(sql As String) As DataTable
            Dim answer As DataTable = Nothing
            For Each s In Statements(sql)
                Dim st As Integer = s.Item1
                If IsWord(st, "IF") AndAlso IsWord(st + 1, "EXISTS") AndAlso IsOp(st + 2, "(") AndAlso IsWord(st + 3, "SELECT") Then
                    ' IF EXISTS (SELECT ...) statement: the statement runs only when the sub-query has rows
                    Dim found As DataTable = SelectRows(st + 3, MatchClose(st + 2))
                    If found Is Nothing Then Return Nothing
                    answer = If(answer, New DataTable())
                    If found.Rows.Count = 0 Then Continue For
                    st = MatchClose(st + 2) + 1
                End If
                If IsWord(st, "WITH") Then
                    ' WITH x AS (SELECT ...)[, y AS (...)] SELECT ...: each inner query is read as a table of that name
                    Do
                        If Not IsWord(st + 2, "AS") OrElse Not IsOp(st + 3, "(") Then Return Nothing
                        Dim t As DataTable = SelectRows(st + 4, MatchClose(st + 3))
                        If t Is Nothing Then Return Nothing
                        m_Ctes(m_T(st + 1).Text) = t
                        st = MatchClose(st + 3) + 1
                    Loop While IsOp(st, ",")
                End If
                If IsWord(st, "DECLARE") AndAlso m_T(st + 1).Kind = "p"c Then
                    ' DECLARE @x type = value: a parameter from here on
                    Dim j As Integer = st + 2
                    While j < s.Item2 AndAlso Not IsOp(j, "=")
                        j += 1
                    End While
                    j += 1
                    Dim v As Object = Value(j, s.Item2, Nothing, Nothing)
                    If IsWord(st + 2, "DATE") AndAlso TypeOf v Is DateTime Then v = CDate(v).Date
                    m_Params = m_Params.Concat({New SqlParameter(m_T(st + 1).Text, If(v Is Unreadable, DBNull.Value, v))}).ToArray()
                ElseIf IsWord(st, "SELECT") Then
                    answer = SelectRows(st, s.Item2)
                ElseIf IsWord(st, "EXEC", "EXECUTE") AndAlso s.Item2 > st + 1 Then
                    answer = Procedure(m_T(st + 1).Text, m_Params)
                Else
                    Change(st, s.Item2)
                End If
            Next
            Return answer
        End Function

        ''' <summary>Runs every statement of the batch; the rows changed, or Nothing if none could be read.</summary>
        Public Function NonQuery(sql As String) As Integer?
            Dim total As Integer? = Nothing
            For Each s In Statements(sql)
                Dim n As Integer? = Change(s.Item1, s.Item2)
                If n.HasValue Then total = If(total, 0) + n.Value
            Next
            Return total
        End Function

        ''' <summary>A procedure's or function's rows whose column named after one of its parameters equals its value.</summary>
        Public Function Procedure(name As String, params As IEnumerable(Of DbParameter)) As DataTable
            ' No procedure or function body is run: its answer is always drawn from a table of the
            ' data file that has its name. SQL Server would run the statements the procedure or
            ' function holds.
            Dim t As DataTable = TableOf(name)
            Dim result As DataTable = If(t Is Nothing, New DataTable(name), t.Clone())
            If t Is Nothing Then Return result
            For Each r As DataRow In t.Rows
                If params.All(Function(p) p Is Nothing OrElse Not t.Columns.Contains(p.ParameterName.TrimStart("@"c)) OrElse
                                  CompareValues(r(p.ParameterName.TrimStart("@"c)), p.Value).GetValueOrDefault(1) = 0) Then result.ImportRow(r)
            Next
            Return result
        End Function

        ' ---- statements ----
        Private Iterator Function Statements(sql As String) As IEnumerable(Of Tuple(Of Integer, Integer))
            m_T = Tokenize(If(sql, ""))
            Dim start As Integer = 0
            For i As Integer = 0 To m_T.Count
                If i = m_T.Count OrElse IsOp(i, ";") Then
                    If i > start Then Yield Tuple.Create(start, i)
                    start = i + 1
                ElseIf i > start AndAlso IsWord(i, "INSERT", "UPDATE", "DELETE") AndAlso Not IsWord(start, "IF", "MERGE") Then
                    Yield Tuple.Create(start, i) ' T-SQL needs no ";" between statements
                    start = i
                ElseIf IsOp(i, "(") Then
                    i = MatchClose(i)
                End If
            Next
        End Function

        Private Function Change(s As Integer, e As Integer) As Integer?
            If IsWord(s, "INSERT") Then Return Insert(s + 1, e)
            If IsWord(s, "UPDATE") Then Return Update(s + 1, e)
            If IsWord(s, "DELETE") Then Return Delete(s + 1, e)
            Return Nothing
        End Function

        Private Function SelectRows(s As Integer, e As Integer) As DataTable
            Dim i As Integer = s + 1
            Dim distinct As Boolean = IsWord(i, "DISTINCT")
            If distinct Then i += 1
            Dim top As Integer = -1
            If IsWord(i, "TOP") Then
                Dim n As Integer = If(IsOp(i + 1, "("), i + 2, i + 1)
                If m_T(n).Kind <> "d"c Then Return Nothing
                top = CInt(Decimal.Parse(m_T(n).Text, Invariant))
                i = If(IsOp(i + 1, "("), MatchClose(i + 1) + 1, i + 2)
            End If
            Dim fromAt As Integer = FindWord(i, e, "FROM")
            Dim items As List(Of Tuple(Of Integer, Integer)) = SplitCommas(i, If(fromAt < 0, ClauseEnd(i, e, "WHERE", "ORDER", "GROUP", "UNION"), fromAt))
            ' UNION is not combined here: the query reads as unreadable, and RunQuery then answers
            ' with the whole table after FROM. SQL Server appends the second query's rows.
            If FindWord(i, e, "UNION") >= 0 Then Return Nothing
            Dim work As DataTable, rows As List(Of DataRow) = Nothing, after As Integer
            If fromAt < 0 Then
                Dim fn As Integer = FunctionCall(i, If(items.Count > 0, items.Last().Item2, i))
                work = If(fn < 0, New DataTable(), FunctionRows(fn, Nothing))
                If work Is Nothing Then Return Nothing ' a function the database lacks
                If work.Rows.Count = 0 Then work.Rows.Add() ' plain values, or a scalar function without a row for its arguments: one row (NULL)
                rows = work.Rows.Cast(Of DataRow)().ToList()
                after = If(items.Count > 0, items.Last().Item2, i)
            Else
                work = FromRows(fromAt + 1, e, after, rows)
                If work Is Nothing Then Return Nothing ' a function the database lacks, or a sub-query that can't be read
            End If
            Dim whereAt As Integer = FindWord(after, e, "WHERE")
            Dim groupAt As Integer = FindWord(after, e, "GROUP")
            Dim orderAt As Integer = FindWord(after, e, "ORDER")
            If whereAt >= 0 Then
                ' HAVING only ends the WHERE and GROUP BY clauses. It is never evaluated, so every
                ' group stays, where SQL Server drops the groups whose HAVING condition fails.
                Dim whereEnd As Integer = ClauseEnd(whereAt, e, "GROUP", "ORDER", "HAVING")
                rows = rows.Where(Function(r) Holds(whereAt + 1, whereEnd, r)).ToList()
            End If
            Dim aggregate As Boolean = items.Any(Function(it) HasAggregate(it.Item1, it.Item2))
            Dim groups As List(Of List(Of DataRow)) = rows.Select(Function(r) New List(Of DataRow) From {r}).ToList()
            If aggregate AndAlso groupAt < 0 Then groups = New List(Of List(Of DataRow)) From {rows}
            If aggregate AndAlso groupAt >= 0 Then
                Dim keys = SplitCommas(groupAt + 2, ClauseEnd(groupAt, e, "ORDER", "HAVING"))
                ' A select item that is neither grouped nor aggregated takes the group's first
                ' row's value. SQL Server rejects such a query with an error.
                groups = rows.GroupBy(Function(r) KeyOf(keys, r)).Select(Function(g) g.ToList()).ToList()
            End If
            ' The answer: the select items, computed per row (per group with aggregates), then the first table's other columns.
            Dim outerWindow As List(Of DataRow) = m_Window
            m_Window = rows
            Dim specs As New List(Of Tuple(Of String, Object)) ' a column's name and a DataColumn of the row or a select item's tokens
            For k As Integer = 0 To items.Count - 1
                Dim it = items(k)
                If IsOp(it.Item1, "*") OrElse m_T(it.Item1).Text = "*" Then
                    Dim q As String = If(IsOp(it.Item1, "*"), Nothing, m_T(it.Item1).Qualifier & ".")
                    specs.AddRange(work.Columns.Cast(Of DataColumn)().Where(Function(c) q Is Nothing OrElse c.ColumnName.StartsWith(q, StringComparison.OrdinalIgnoreCase)).Select(Function(c) Tuple.Create(Unqualified(c.ColumnName), CObj(c))))
                ElseIf groups.Count = 0 OrElse Value(it.Item1, ExpressionEnd(it), groups(0).FirstOrDefault(), groups(0)) IsNot Unreadable Then
                    specs.Add(Tuple.Create(If(ItemAlias(it), If(it.Item2 = it.Item1 + 1 AndAlso m_T(it.Item1).Kind = "n"c, m_T(it.Item1).Text, "Column" & (k + 1))), CObj(it)))
                End If ' an item that can't be computed: the row's own column of that name stays
            Next
            Dim itemCount As Integer = specs.Count
            ' The answer carries, after the select items, the first table's columns that no item
            ' names. SQL Server returns only the selected columns.
            If Not aggregate Then specs.AddRange(work.Columns.Cast(Of DataColumn)().Where(Function(c) Not c.ColumnName.Contains(".") OrElse c.ColumnName.StartsWith(work.TableName & ".", StringComparison.OrdinalIgnoreCase)).Select(Function(c) Tuple.Create(Unqualified(c.ColumnName), CObj(c))))
            Dim answers = groups.Select(Function(g) Tuple.Create(specs.Select(Function(sp) CellValue(sp.Item2, g)).ToArray(), g)).ToList()
            If distinct OrElse (groupAt >= 0 AndAlso Not aggregate) Then
                answers = answers.GroupBy(Function(a) String.Join(ChrW(1), a.Item1.Take(itemCount).Select(Function(v) ToText(v).ToUpperInvariant()))).Select(Function(g) g.First()).ToList()
            End If
            If orderAt >= 0 AndAlso IsWord(orderAt + 1, "BY") Then
                answers = Sorted(answers, SplitCommas(orderAt + 2, e),
                                 Function(a, k)
                                     Dim v As Object = Value(k.Item1, k.Item2, a.Item2.FirstOrDefault(), a.Item2)
                                     Dim named As Integer = specs.FindIndex(Function(sp) sp.Item1.Equals(m_T(k.Item1).Text, StringComparison.OrdinalIgnoreCase))
                                     Return If(v Is Unreadable AndAlso named >= 0 AndAlso k.Item2 = k.Item1 + 1, a.Item1(named), v)
                                 End Function)
            End If
            m_Window = outerWindow
            If top >= 0 Then answers = answers.Take(top).ToList()
            Dim result As New DataTable(work.TableName)
            Dim used As New List(Of Integer) ' the specs that become columns: an item's name once, a row's column when no item has its name
            For n As Integer = 0 To specs.Count - 1
                Dim name As String = specs(n).Item1
                If result.Columns.Contains(name) Then
                    If n >= itemCount Then Continue For
                    name = "Column" & (n + 1)
                End If
                result.Columns.Add(name, If(TypeOf specs(n).Item2 Is DataColumn, CType(specs(n).Item2, DataColumn).DataType, GetType(Object)))
                used.Add(n)
            Next
            For Each a In answers
                result.Rows.Add(used.Select(Function(n) a.Item1(n)).ToArray())
            Next
            Return result
        End Function

        ''' <summary>A column's value in the group's first row, or a select item's value over the group (NULL where it can't be computed).</summary>
        Private Function CellValue(spec As Object, group As List(Of DataRow)) As Object
            Dim row As DataRow = group.FirstOrDefault()
            If TypeOf spec Is DataColumn Then Return If(row Is Nothing, DBNull.Value, row(CType(spec, DataColumn)))
            Dim it = CType(spec, Tuple(Of Integer, Integer))
            Dim v As Object = Value(it.Item1, ExpressionEnd(it), row, group)
            Return If(v Is Unreadable, DBNull.Value, v)
        End Function

        Private Shared Function Unqualified(column As String) As String
            Return column.Substring(column.IndexOf("."c) + 1)
        End Function

        ''' <summary>The values of the expressions in a row, as one text (GROUP BY, PARTITION BY).</summary>
        Private Function KeyOf(keys As List(Of Tuple(Of Integer, Integer)), row As DataRow) As String
            Return String.Join(ChrW(1), keys.Select(Function(k) ToText(Value(k.Item1, k.Item2, row, Nothing)).ToUpperInvariant()))
        End Function

        ''' <summary>The list stably sorted by ORDER BY keys (an expression, then ASC or DESC); NULL first.</summary>
        Private Function Sorted(Of TItem)(list As List(Of TItem), keys As List(Of Tuple(Of Integer, Integer)), key As Func(Of TItem, Tuple(Of Integer, Integer), Object)) As List(Of TItem)
            For Each k In Enumerable.Reverse(keys)
                Dim desc As Boolean = IsWord(k.Item2 - 1, "DESC")
                Dim range = Tuple.Create(k.Item1, If(IsWord(k.Item2 - 1, "ASC", "DESC"), k.Item2 - 1, k.Item2))
                Dim ranked = list.Select(Function(x, n) Tuple.Create(x, key(x, range), n)).ToList()
                ranked.Sort(Function(a, b)
                                Dim c As Integer = If(CompareValues(a.Item2, b.Item2), If(IsNull(a.Item2), If(IsNull(b.Item2), 0, -1), 1))
                                Return If(c <> 0, If(desc, -c, c), a.Item3.CompareTo(b.Item3))
                            End Function)
                list = ranked.Select(Function(x) x.Item1).ToList()
            Next
            Return list
        End Function

        ''' <summary>
        ''' The FROM clause at i: a table, function or sub-query with its alias, then [INNER|LEFT [OUTER]] JOIN ... ON ...
        ''' and CROSS/OUTER APPLY. A table with a column "alias.column" for each column of each table the data file
        ''' holds, and the clause's rows (a joined table the file lacks has its columns in the rows before it, and
        ''' its ON conditions act on them); Nothing when it can't be read. after: where the clause ends.
        ''' </summary>
        Private Function FromRows(i As Integer, e As Integer, ByRef after As Integer, ByRef rows As List(Of DataRow)) As DataTable
            Dim work As New DataTable()
            rows = New List(Of DataRow) From {work.Rows.Add()}
            Dim first As Boolean = True
            Do
                Dim outer As Boolean = IsWord(i, "LEFT", "OUTER")
                If Not first Then
                    If IsWord(i, "LEFT", "INNER", "CROSS") Then i += 1
                    If IsWord(i, "OUTER") Then i += 1
                    If Not IsWord(i, "JOIN", "APPLY") Then Exit Do
                    i += 1
                End If
                Dim t As DataTable = Nothing, name As String = Nothing, fn As Integer = -1
                If IsOp(i, "(") AndAlso IsWord(i + 1, "SELECT") Then
                    t = SelectRows(i + 1, MatchClose(i))
                    i = MatchClose(i) + 1
                    If t Is Nothing Then Return Nothing
                ElseIf i < e AndAlso m_T(i).Kind = "n"c Then
                    name = m_T(i).Text
                    If IsOp(i + 1, "(") Then fn = i Else t = TableOf(name)
                    i = If(fn >= 0, MatchClose(i + 1), i) + 1
                    If fn >= 0 Then t = TableOf(name)
                    If first AndAlso t Is Nothing Then
                        If fn >= 0 Then Return Nothing
                        ' A FROM table the data file lacks reads as an empty table of that name,
                        ' so the query has no rows. SQL Server fails with an invalid object name.
                        t = New DataTable(name)
                    End If
                Else
                    Return Nothing
                End If
                If IsWord(i, "AS") Then i += 1
                If i < e AndAlso m_T(i).Kind = "n"c AndAlso Not IsWord(i, "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "ON", "JOIN", "INNER", "LEFT", "CROSS", "OUTER", "OPTION", "WITH") Then name = m_T(i).Text : i += 1
                If IsWord(i, "WITH") AndAlso IsOp(i + 1, "(") Then i = MatchClose(i + 1) + 1 ' table hints
                Dim onAt As Integer = If(IsWord(i, "ON"), i + 1, -1)
                If onAt >= 0 Then i = JoinEnd(onAt, e)
                If first Then work.TableName = If(name, "")
                If t IsNot Nothing Then
                    m_Held.Add(If(name, ""))
                    For Each c As DataColumn In t.Columns
                        If Not work.Columns.Contains(name & "." & c.ColumnName) Then work.Columns.Add(name & "." & c.ColumnName, c.DataType)
                    Next
                End If
                Dim joined As New List(Of DataRow)
                For Each r As DataRow In rows
                    If t Is Nothing Then ' the file lacks it: its columns are the row's
                        If outer OrElse onAt < 0 OrElse Holds(onAt, i, r) Then joined.Add(r)
                        Continue For
                    End If
                    Dim matches As Integer = 0
                    For Each jr As DataRow In If(fn >= 0, FunctionRows(fn, r), t).Rows
                        Dim c As DataRow = work.NewRow()
                        c.ItemArray = r.ItemArray
                        For Each col As DataColumn In jr.Table.Columns
                            c(name & "." & col.ColumnName) = jr(col)
                        Next
                        work.Rows.Add(c)
                        If onAt < 0 OrElse Holds(onAt, i, c) Then joined.Add(c) : matches += 1
                    Next
                    If matches = 0 AndAlso outer Then joined.Add(r) ' LEFT JOIN: the joined columns stay NULL
                Next
                rows = joined
                first = False
            Loop
            after = i
            Return work
        End Function

        ''' <summary>Where a JOIN's ON condition ends: the next join, or the query's next clause.</summary>
        Private Function JoinEnd(s As Integer, e As Integer) As Integer
            Dim i As Integer = s
            While i < e
                If IsWord(i, "JOIN", "INNER", "CROSS", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "OPTION") OrElse (IsWord(i, "LEFT", "OUTER") AndAlso Not IsOp(i + 1, "(")) Then Return i
                i = If(IsOp(i, "("), MatchClose(i), i) + 1
            End While
            Return e
        End Function

        Private Function Insert(i As Integer, e As Integer) As Integer?
            If IsWord(i, "INTO") Then i += 1
            If m_T(i).Kind <> "n"c OrElse Not IsOp(i + 1, "(") Then Return Nothing
            Dim name As String = m_T(i).Text
            Dim close As Integer = MatchClose(i + 1)
            Dim columns As List(Of String) = SplitCommas(i + 2, close).Select(Function(c) m_T(c.Item1).Text).ToList()
            If Not IsWord(close + 1, "VALUES") Then Return Nothing
            Dim t As DataTable = TableOf(name)
            ' INSERT into a table the data file lacks creates that table, with a text column for
            ' each column named. SQL Server fails with an invalid object name.
            If t Is Nothing Then t = m_Db.Tables.Add(name)
            Dim idColumn As DataColumn = t.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) {"ID", "AUTOID"}.Contains(c.ColumnName.ToUpperInvariant()) AndAlso
                                                                                                   Not columns.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase))
            Dim count As Integer = 0
            Dim j As Integer = close + 2
            While IsOp(j, "(")
                Dim tupleEnd As Integer = MatchClose(j)
                Dim values = SplitCommas(j + 1, tupleEnd).Select(Function(v) Value(v.Item1, v.Item2, Nothing, Nothing)).ToList()
                Dim row As DataRow = t.NewRow()
                For k As Integer = 0 To Math.Min(columns.Count, values.Count) - 1
                    If values(k) IsNot Unreadable Then SetCell(row, columns(k), values(k))
                Next
                If idColumn IsNot Nothing Then
                    Dim ids = t.Rows.Cast(Of DataRow)().Select(Function(r) ToNumber(r(idColumn))).Where(Function(n) n.HasValue).Select(Function(n) n.Value)
                    ' A column named ID or AUTOID that the INSERT doesn't give gets the greatest
                    ' number held plus 1 (held 3, 7 and 5: 8), so a deleted top value is handed
                    ' out again. SQL Server numbers only a column declared IDENTITY, from its seed
                    ' and increment, and does not reuse a value after a delete.
                    SetCell(row, idColumn.ColumnName, If(ids.Any(), ids.Max(), 0D) + 1D)
                End If
                t.Rows.Add(row)
                count += 1
                j = tupleEnd + 1
                If IsOp(j, ",") Then j += 1
            End While
            Return count
        End Function

        Private Function Update(i As Integer, e As Integer) As Integer?
            If m_T(i).Kind <> "n"c OrElse Not IsWord(i + 1, "SET") Then Return Nothing
            Dim t As DataTable = TableOf(m_T(i).Text)
            Dim whereAt As Integer = FindWord(i + 2, e, "WHERE")
            Dim setEnd As Integer = ClauseEnd(i + 2, e, "WHERE")
            If FindWord(i + 2, setEnd, "FROM", "OUTPUT") >= 0 Then Return Nothing
            ' UPDATE here, and DELETE below, on a table the data file lacks changes 0 rows. SQL
            ' Server fails with an invalid object name.
            If t Is Nothing Then Return 0
            Dim assignments = SplitCommas(i + 2, setEnd).Where(Function(a) IsOp(a.Item1 + 1, "=")).ToList()
            Dim count As Integer = 0
            For Each r As DataRow In t.Rows.Cast(Of DataRow)().ToList()
                If whereAt >= 0 AndAlso Not Holds(whereAt + 1, e, r) Then Continue For
                Dim values = assignments.Select(Function(a) Value(a.Item1 + 2, a.Item2, r, Nothing)).ToList()
                For k As Integer = 0 To assignments.Count - 1
                    If values(k) IsNot Unreadable Then SetCell(r, m_T(assignments(k).Item1).Text, values(k))
                Next
                count += 1
            Next
            Return count
        End Function

        Private Function Delete(i As Integer, e As Integer) As Integer?
            If IsWord(i, "FROM") Then i += 1
            If m_T(i).Kind <> "n"c OrElse FindWord(i + 1, e, "FROM") >= 0 Then Return Nothing
            Dim t As DataTable = TableOf(m_T(i).Text)
            If t Is Nothing Then Return 0
            Dim whereAt As Integer = FindWord(i + 1, e, "WHERE")
            Dim gone = t.Rows.Cast(Of DataRow)().Where(Function(r) whereAt < 0 OrElse Holds(whereAt + 1, e, r)).ToList()
            For Each r In gone : t.Rows.Remove(r) : Next
            Return gone.Count
        End Function

        ' ---- conditions: True, False, or Nothing when they can't be read (then they hold) ----
        Private Function Holds(s As Integer, e As Integer, row As DataRow) As Boolean
            Dim i As Integer = s
            Dim v As Boolean? = Condition(i, e, row)
            ' A condition that can't be read holds, so the row stays. Examples are one on a column
            ' that neither the row nor the statement's tables have, or one on a parameter that
            ' wasn't given. SQL Server rejects an unknown column or an undeclared variable with an
            ' error.
            Return Not v.HasValue OrElse v.Value
        End Function

        Private Function Condition(ByRef i As Integer, e As Integer, row As DataRow) As Boolean?
            Dim v As Boolean? = Conjunction(i, e, row)
            While i < e AndAlso IsWord(i, "OR")
                i += 1
                Dim w As Boolean? = Conjunction(i, e, row)
                v = v Or w
            End While
            Return v
        End Function

        Private Function Conjunction(ByRef i As Integer, e As Integer, row As DataRow) As Boolean?
            Dim v As Boolean? = Predicate(i, e, row)
            While i < e AndAlso IsWord(i, "AND")
                i += 1
                Dim w As Boolean? = Predicate(i, e, row)
                v = v And w
            End While
            Return v
        End Function

        Private Function Predicate(ByRef i As Integer, e As Integer, row As DataRow) As Boolean?
            If IsWord(i, "NOT") Then
                i += 1
                Dim v As Boolean? = Predicate(i, e, row)
                Return Not v
            End If
            If IsOp(i, "(") AndAlso Not IsWord(i + 1, "SELECT") Then
                Dim close As Integer = MatchClose(i), j As Integer = i + 1
                Dim v As Boolean? = Condition(j, close, row)
                If j = close AndAlso (close + 1 >= e OrElse IsWord(close + 1, "AND", "OR") OrElse IsOp(close + 1, ")")) Then
                    i = close + 1
                    Return v
                End If
            End If
            Dim result As Boolean? = Comparison(i, e, row)
            If i < e AndAlso Not IsWord(i, "AND", "OR") Then
                SkipCondition(i, e)
                Return Nothing
            End If
            Return result
        End Function

        Private Function Comparison(ByRef i As Integer, e As Integer, row As DataRow) As Boolean?
            If IsWord(i, "EXISTS") Then
                ' EXISTS and NOT EXISTS inside a condition are not run, so the condition holds for
                ' every row (NOT of Nothing stays Nothing). SQL Server keeps only the rows for
                ' which the sub-query has rows, or lacks them.
                SkipCondition(i, e)
                Return Nothing
            End If
            Dim leftAt As Integer = i
            Dim left As Object = Value(i, e, row, Nothing)
            Dim leftQuoted As Boolean = Quoted(leftAt, i)
            Dim negate As Boolean = False
            If IsWord(i, "IS") Then
                negate = IsWord(i + 1, "NOT")
                i += If(negate, 3, 2)
                If left Is Unreadable Then Return Nothing
                Return IsNull(left) Xor negate
            End If
            If IsWord(i, "NOT") Then negate = True : i += 1
            Dim result As Boolean?
            If IsWord(i, "IN") AndAlso IsOp(i + 1, "(") Then
                Dim close As Integer = MatchClose(i + 1)
                Dim values As List(Of Object)
                If IsWord(i + 2, "SELECT") Then
                    values = SubQuery(i + 2, close)
                Else
                    values = SplitCommas(i + 2, close).Select(Function(v) Value(v.Item1, v.Item2, row, Nothing)).ToList()
                End If
                i = close + 1
                If left Is Unreadable OrElse values Is Nothing OrElse values.Contains(Unreadable) Then Return Nothing
                If IsNull(left) Then Return False ' NULL [NOT] IN (...) is unknown
                ' A NULL in the list never matches, so with NOT a value that matches nothing else
                ' holds: 2 NOT IN (1, NULL) keeps the row. Under SQL Server's ANSI_NULLS default
                ' that test is unknown and the row is dropped.
                result = values.Any(Function(v) CompareValues(left, v).GetValueOrDefault(1) = 0)
            ElseIf IsWord(i, "LIKE") Then
                i += 1
                Dim pattern As Object = Value(i, e, row, Nothing)
                If left Is Unreadable OrElse pattern Is Unreadable Then Return Nothing
                If IsNull(left) OrElse IsNull(pattern) Then Return False
                result = Regex.IsMatch(ToText(left), "^" & Regex.Replace(ToText(pattern), "%|_|\[[^\]]*\]|[^%_\[]+",
                    Function(m) If(m.Value = "%", ".*", If(m.Value = "_", ".", If(m.Value.StartsWith("["), m.Value, Regex.Escape(m.Value))))) & "$",
                    RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ElseIf IsWord(i, "BETWEEN") Then
                i += 1
                Dim low As Object = Value(i, e, row, Nothing)
                If Not IsWord(i, "AND") Then Return Nothing
                i += 1
                Dim high As Object = Value(i, e, row, Nothing)
                If left Is Unreadable OrElse low Is Unreadable OrElse high Is Unreadable Then Return Nothing
                result = CompareValues(left, low) >= 0 AndAlso CompareValues(left, high) <= 0
            ElseIf i < e AndAlso m_T(i).Kind = "o"c AndAlso {"=", "<>", "!=", "<", "<=", ">", ">="}.Contains(m_T(i).Text) Then
                Dim op As String = m_T(i).Text
                i += 1
                Dim rightAt As Integer = i
                Dim right As Object = Value(i, e, row, Nothing)
                If left Is Unreadable OrElse right Is Unreadable Then Return Nothing
                Dim c As Integer? = CompareValues(left, right, leftQuoted OrElse Quoted(rightAt, i))
                If c Is Nothing Then Return False
                Select Case op
                    Case "=" : result = c = 0
                    Case "<>", "!=" : result = c <> 0
                    Case "<" : result = c < 0
                    Case "<=" : result = c <= 0
                    Case ">" : result = c > 0
                    Case Else : result = c >= 0
                End Select
            Else
                Return Nothing
            End If
            Return If(negate, Not result, result)
        End Function

        ''' <summary>Whether the value at s..e is a quoted string alone.</summary>
        Private Function Quoted(s As Integer, e As Integer) As Boolean
            Return e = s + 1 AndAlso m_T(s).Kind = "s"c
        End Function

        ''' <summary>The first column of a sub-query's rows (read once per statement), or Nothing when it can't be read.</summary>
        Private Function SubQuery(s As Integer, e As Integer) As List(Of Object)
            Dim values As List(Of Object) = Nothing
            If Not m_SubQueries.TryGetValue(s, values) Then
                ' The sub-query is read once per statement and without the outer row. A sub-query
                ' that refers to the outer query's columns therefore gives the same values for
                ' every outer row. SQL Server evaluates a correlated sub-query for each outer row.
                Dim t As DataTable = SelectRows(s, e)
                values = If(t Is Nothing OrElse t.Columns.Count = 0, Nothing, t.Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToList())
                m_SubQueries(s) = values
            End If
            Return values
        End Function

        Private Sub SkipCondition(ByRef i As Integer, e As Integer)
            While i < e AndAlso Not IsWord(i, "AND", "OR") AndAlso Not IsOp(i, ")")
                i = If(IsOp(i, "("), MatchClose(i), i) + 1
            End While
        End Sub

        ' ---- values: parameters, literals, columns of the row, GETDATE(), ISNULL, aggregates over the group, + - * / ----
        Private Function Value(ByRef i As Integer, e As Integer, row As DataRow, group As IList(Of DataRow)) As Object
            Dim v As Object = Factor(i, e, row, group)
            While i < e AndAlso IsOp(i, "+", "-", "*", "/")
                Dim op As String = m_T(i).Text
                i += 1
                Dim w As Object = Factor(i, e, row, group)
                If v Is Unreadable OrElse w Is Unreadable Then
                    v = Unreadable
                ElseIf IsNull(v) OrElse IsNull(w) Then
                    v = DBNull.Value
                ElseIf TypeOf v Is DateTime AndAlso ToNumber(w).HasValue AndAlso (op = "+" OrElse op = "-") Then
                    v = CDate(v).AddDays(If(op = "+", 1, -1) * ToNumber(w).Value) ' a date plus or minus days
                ElseIf ToNumber(v).HasValue AndAlso ToNumber(w).HasValue AndAlso Not (op = "+" AndAlso TypeOf v Is String AndAlso TypeOf w Is String) Then
                    Dim a As Decimal = ToNumber(v).Value, b As Decimal = ToNumber(w).Value
                    ' Numbers are decimals here, so 7 / 2 gives 3.5, where SQL Server's division
                    ' of two int values gives 3. A division by zero throws, and Evaluate catches
                    ' it, so the statement gets the answer of an unreadable one instead of SQL
                    ' Server's divide-by-zero error.
                    v = If(op = "+", a + b, If(op = "-", a - b, If(op = "*", a * b, a / b)))
                ElseIf op = "+" Then
                    ' A text that is not a number plus a number is joined as text ('A' + 1 gives
                    ' A1). SQL Server tries to convert the text to int and fails.
                    v = ToText(v) & ToText(w)
                Else
                    v = Unreadable
                End If
            End While
            Return v
        End Function

        Private Function Factor(ByRef i As Integer, e As Integer, row As DataRow, group As IList(Of DataRow)) As Object
            If i >= e Then Return Unreadable
            Dim t As Token = m_T(i)
            i += 1
            Select Case t.Kind
                Case "p"c
                    Dim p As DbParameter = m_Params.FirstOrDefault(Function(x) x IsNot Nothing AndAlso String.Equals(x.ParameterName.TrimStart("@"c), t.Text.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
                    Return If(p Is Nothing, Unreadable, If(p.Value, DBNull.Value))
                Case "s"c
                    Return t.Text
                Case "d"c
                    Return Decimal.Parse(t.Text, NumberStyles.Float, Invariant)
                Case "o"c
                    If t.Text = "-" Then
                        Dim v As Object = Factor(i, e, row, group)
                        Return If(ToNumber(v).HasValue AndAlso Not IsNull(v), CObj(-ToNumber(v).Value), Unreadable)
                    End If
                    If t.Text <> "(" Then Return Unreadable
                    Dim close As Integer = MatchClose(i - 1)
                    Dim inner As Object
                    If IsWord(i, "SELECT") Then ' a sub-query as a value: its first row's first column, or NULL
                        Dim values As List(Of Object) = SubQuery(i, close)
                        inner = If(values Is Nothing, Unreadable, If(values.Count = 0, DBNull.Value, values(0)))
                        i = close
                    Else
                        inner = Value(i, close, row, group)
                    End If
                    If i <> close Then inner = Unreadable
                    i = close + 1
                    Return inner
            End Select
            If t.Text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
            If t.Text.Equals("CASE", StringComparison.OrdinalIgnoreCase) Then
                ' CASE [x] WHEN condition (or value) THEN value ... [ELSE value] END
                Dim endAt As Integer = CaseWord(i, e, "END")
                Dim subject As Object = If(IsWord(i, "WHEN"), Nothing, Value(i, endAt, row, group))
                Dim result As Object = DBNull.Value
                While IsWord(i, "WHEN")
                    Dim thenAt As Integer = CaseWord(i + 1, endAt, "THEN"), j As Integer = i + 1
                    Dim holds As Boolean? = If(subject Is Nothing, Condition(j, thenAt, row), CompareValues(subject, Value(j, thenAt, row, group)) = 0)
                    i = CaseWord(thenAt + 1, endAt, "WHEN", "ELSE", "END")
                    If subject Is Unreadable OrElse Not holds.HasValue Then result = Unreadable : i = endAt : Exit While
                    If holds.Value Then
                        j = thenAt + 1
                        result = Value(j, i, row, group)
                        i = endAt ' a WHEN that holds: its ELSE is not read
                        Exit While
                    End If
                End While
                If IsWord(i, "ELSE") Then
                    Dim j As Integer = i + 1
                    result = Value(j, endAt, row, group)
                End If
                i = endAt + 1
                Return result
            End If
            If Not IsOp(i, "(") Then
                Dim c As DataColumn = If(row Is Nothing, Nothing, ColumnOf(row.Table, t))
                Return If(c Is Nothing, Unreadable, row(c))
            End If
            Dim argsEnd As Integer = MatchClose(i), nameAt As Integer = i - 1
            Dim args As List(Of Tuple(Of Integer, Integer)) = SplitCommas(i + 1, argsEnd)
            i = argsEnd + 1
            Dim arg = Function(k As Integer) If(k < args.Count, Value(args(k).Item1, args(k).Item2, row, group), Unreadable)
            Select Case t.Text.ToUpperInvariant()
                Case "GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP"
                    ' whole seconds: the text a data file's column holds keeps no more, so a time read back equals the one written
                    Dim now As DateTime = DateTime.Now
                    ' SQL Server keeps fractions of a second: steps of about 3 ms for GETDATE, 100
                    ' ns for SYSDATETIME. Here all three names give the same local time with the
                    ' fraction dropped.
                    Return now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerSecond))
                Case "NULLIF"
                    Dim v As Object = arg(0), w As Object = arg(1)
                    Return If(v Is Unreadable OrElse w Is Unreadable, Unreadable, If(CompareValues(v, w) = 0, DBNull.Value, v))
                Case "LEFT", "RIGHT", "LEN"
                    Dim v As Object = arg(0), n As Object = If(args.Count > 1, arg(1), 0)
                    If v Is Unreadable OrElse n Is Unreadable OrElse IsNull(v) OrElse IsNull(n) Then Return If(v Is Unreadable OrElse n Is Unreadable, Unreadable, DBNull.Value)
                    Dim text As String = ToText(v), k As Integer = Math.Min(text.Length, CInt(ToNumber(n)))
                    Return If(t.Text.ToUpperInvariant() = "LEN", CObj(text.TrimEnd().Length), If(t.Text.ToUpperInvariant() = "LEFT", text.Substring(0, k), text.Substring(text.Length - k)))
                Case "SUBSTRING"
                    Dim v As Object = arg(0), p As Decimal? = ToNumber(arg(1)), n As Decimal? = ToNumber(arg(2))
                    If v Is Unreadable OrElse IsNull(v) OrElse Not p.HasValue OrElse Not n.HasValue Then Return If(IsNull(v), v, Unreadable)
                    Dim text As String = ToText(v), a As Integer = CInt(Math.Min(Math.Max(p.Value - 1, 0), text.Length))
                    Return text.Substring(a, CInt(Math.Min(Math.Max(p.Value - 1 + n.Value, 0), text.Length)) - a)
                Case "RTRIM", "LTRIM"
                    Dim v As Object = arg(0)
                    Return If(v Is Unreadable OrElse IsNull(v), v, If(t.Text.ToUpperInvariant() = "RTRIM", ToText(v).TrimEnd(), ToText(v).TrimStart()))
                Case "LOWER"
                    Dim v As Object = arg(0)
                    Return If(v Is Unreadable OrElse IsNull(v), v, ToText(v).ToLowerInvariant())
                Case "REPLACE" ' REPLACE(text, find, with), ignoring case as the comparisons do
                    Dim v As Object = arg(0), find As Object = arg(1), [with] As Object = arg(2)
                    If v Is Unreadable OrElse find Is Unreadable OrElse [with] Is Unreadable Then Return Unreadable
                    Return If(IsNull(v) OrElse IsNull(find) OrElse IsNull([with]), DBNull.Value, CObj(If(Replace(ToText(v), ToText(find), ToText([with]), Compare:=CompareMethod.Text), "")))
                Case "YEAR"
                    Dim v As Object = arg(0)
                    If v Is Unreadable OrElse IsNull(v) Then Return v
                    Dim d As DateTime? = ToDate(v)
                    Return If(d.HasValue, CObj(d.Value.Year), Unreadable)
                Case "REVERSE"
                    Dim v As Object = arg(0)
                    Return If(v Is Unreadable OrElse IsNull(v), v, StrReverse(ToText(v)))
                Case "CHARINDEX" ' CHARINDEX(find, text): the place of find in text from 1, 0 if none
                    Dim find As Object = arg(0), v As Object = arg(1)
                    If find Is Unreadable OrElse v Is Unreadable Then Return Unreadable
                    Return If(IsNull(find) OrElse IsNull(v), DBNull.Value, CObj(ToText(v).IndexOf(ToText(find), StringComparison.OrdinalIgnoreCase) + 1))
                Case "CONVERT", "CAST"
                    ' CONVERT(type, value[, style]) or CAST(value AS type)
                    If args.Count = 0 Then Return Unreadable
                    Dim asAt As Integer = FindWord(args(0).Item1, args(0).Item2, "AS")
                    If t.Text.ToUpperInvariant() = "CAST" Then
                        If asAt < 0 Then Return Unreadable
                        Dim j As Integer = args(0).Item1
                        Return Converted(Value(j, asAt, row, group), m_T(asAt + 1).Text, Nothing)
                    End If
                    Return Converted(arg(1), m_T(args(0).Item1).Text, If(args.Count > 2, arg(2), Nothing))
                Case "DATEADD", "DATEPART"
                    Dim moment As Object = arg(args.Count - 1)
                    Dim d As DateTime? = ToDate(moment), n As Decimal? = If(args.Count > 2, ToNumber(arg(1)), 0D)
                    If Not d.HasValue OrElse Not n.HasValue OrElse args.Count < 2 Then Return If(IsNull(moment), DBNull.Value, Unreadable)
                    Dim k As Integer = CInt(n.Value)
                    Select Case m_T(args(0).Item1).Text.ToUpperInvariant()
                        Case "YEAR", "YY", "YYYY" : Return If(args.Count > 2, CObj(d.Value.AddYears(k)), d.Value.Year)
                        Case "MONTH", "MM", "M" : Return If(args.Count > 2, CObj(d.Value.AddMonths(k)), d.Value.Month)
                        ' DATEPART with week reads as unreadable. SQL Server gives the week's
                        ' number in the year.
                        Case "WEEK", "WK", "WW" : Return If(args.Count > 2, CObj(d.Value.AddDays(7 * k)), Unreadable)
                        Case "DAY", "DD", "D" : Return If(args.Count > 2, CObj(d.Value.AddDays(k)), d.Value.Day)
                        Case "WEEKDAY", "DW" : Return If(args.Count > 2, CObj(d.Value.AddDays(k)), CInt(d.Value.DayOfWeek) + 1) ' DATEFIRST 7: Sunday is 1
                        Case "HOUR", "HH" : Return If(args.Count > 2, CObj(d.Value.AddHours(k)), d.Value.Hour)
                        Case "MINUTE", "MI", "N" : Return If(args.Count > 2, CObj(d.Value.AddMinutes(k)), d.Value.Minute)
                    End Select
                    Return Unreadable
                Case "ROW_NUMBER"
                    ' ROW_NUMBER() OVER ([PARTITION BY ...] [ORDER BY ...]): the row's place among the query's rows of its partition
                    If Not IsWord(i, "OVER") OrElse Not IsOp(i + 1, "(") Then Return Unreadable
                    Dim close As Integer = MatchClose(i + 1)
                    Dim orderAt As Integer = FindWord(i + 2, close, "ORDER"), partitionAt As Integer = FindWord(i + 2, close, "PARTITION")
                    i = close + 1
                    If row Is Nothing OrElse m_Window Is Nothing Then Return Unreadable
                    Dim keys = If(partitionAt < 0, New List(Of Tuple(Of Integer, Integer)), SplitCommas(partitionAt + 2, If(orderAt < 0, close, orderAt)))
                    Dim mine As String = KeyOf(keys, row)
                    Dim peers As List(Of DataRow) = m_Window.Where(Function(r) KeyOf(keys, r) = mine).ToList()
                    ' Without ORDER BY the rows keep the query's own order. SQL Server rejects
                    ' ROW_NUMBER without an ORDER BY in its OVER clause.
                    If orderAt >= 0 Then peers = Sorted(peers, SplitCommas(orderAt + 2, close), Function(r, k) Value(k.Item1, k.Item2, r, Nothing))
                    Return peers.IndexOf(row) + 1
                Case "ISNULL", "COALESCE"
                    For Each a In args
                        Dim v As Object = Value(a.Item1, a.Item2, row, group)
                        If v Is Unreadable OrElse Not IsNull(v) Then Return v
                    Next
                    Return DBNull.Value
                Case "COUNT", "MAX", "MIN", "SUM"
                    If group Is Nothing OrElse args.Count <> 1 Then Return Unreadable
                    Dim a = args(0)
                    If IsOp(a.Item1, "*") Then Return group.Count
                    Dim values = group.Select(Function(r) Value(a.Item1, a.Item2, r, Nothing)).ToList()
                    If values.Contains(Unreadable) Then Return Unreadable
                    values = values.Where(Function(v) Not IsNull(v)).ToList()
                    Select Case t.Text.ToUpperInvariant()
                        Case "COUNT" : Return values.Count
                        ' A value that is not a number adds 0 to the sum. SQL Server rejects SUM
                        ' over a text column.
                        Case "SUM" : Return If(values.Count = 0, DBNull.Value, CObj(values.Sum(Function(v) If(ToNumber(v), 0D))))
                        Case Else
                            If values.Count = 0 Then Return DBNull.Value
                            Dim best As Object = values(0)
                            For Each v In values
                                Dim c As Integer? = CompareValues(v, best)
                                If c.HasValue AndAlso If(t.Text.ToUpperInvariant() = "MAX", c > 0, c < 0) Then best = v
                            Next
                            Return best
                    End Select
                Case Else ' a function of the database, per row: its first row's first column that is not an argument's
                    Dim answer As DataTable = FunctionRows(nameAt, row)
                    If answer Is Nothing OrElse answer.Rows.Count = 0 Then Return Unreadable
                    Dim own As List(Of String) = ArgumentColumns(args, answer)
                    Dim c As DataColumn = answer.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(x) Not own.Contains(x.ColumnName, StringComparer.OrdinalIgnoreCase))
                    Return If(c Is Nothing, Unreadable, answer.Rows(0)(c))
            End Select
            Return Unreadable
        End Function

        ' ---- tables ----
        Private Function TableOf(name As String) As DataTable
            If m_Ctes.ContainsKey(name) Then Return m_Ctes(name)
            For Each t As DataTable In m_Db.Tables
                If String.Equals(TORTERIODataSource.LastPart(t.TableName), name, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>The first function call (a name followed by "(") that is not a built-in, or -1.</summary>
        Private Function FunctionCall(s As Integer, e As Integer) As Integer
            For i As Integer = s To e - 2
                If m_T(i).Kind = "n"c AndAlso IsOp(i + 1, "(") AndAlso
                   Not {"ISNULL", "COALESCE", "GETDATE", "COUNT", "MAX", "MIN", "SUM", "CONVERT", "CAST", "NVARCHAR", "DECRYPTBYPASSPHRASE", "NULLIF", "LEFT", "RIGHT", "LEN", "RTRIM", "LTRIM", "SUBSTRING", "DATEADD", "DATEPART", "ROW_NUMBER", "LOWER", "REPLACE", "YEAR", "REVERSE", "CHARINDEX"}.Contains(m_T(i).Text.ToUpperInvariant()) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The rows of the function called at i whose column named after a parameter argument (without @) equals its
        ''' value, and whose column at the place of any other argument equals that; Nothing if the data file lacks it.
        ''' </summary>
        Private Function FunctionRows(i As Integer, row As DataRow) As DataTable
            Dim t As DataTable = TableOf(m_T(i).Text)
            If t Is Nothing Then Return Nothing
            Dim args = SplitCommas(i + 2, MatchClose(i + 1))
            Dim columns = ArgumentColumns(args, t)
            Dim values = args.Select(Function(a) Value(a.Item1, a.Item2, row, Nothing)).ToList()
            Dim result As DataTable = t.Clone()
            For Each r As DataRow In t.Rows
                If Enumerable.Range(0, args.Count).All(Function(k) values(k) Is Unreadable OrElse Not t.Columns.Contains(columns(k)) OrElse
                                                              CompareValues(r(columns(k)), values(k)).GetValueOrDefault(1) = 0) Then result.ImportRow(r)
            Next
            Return result
        End Function

        ''' <summary>The columns of a function's table t that its arguments match: a lone parameter's by its name (without @), any other's by its place.</summary>
        Private Function ArgumentColumns(args As List(Of Tuple(Of Integer, Integer)), t As DataTable) As List(Of String)
            Return args.Select(Function(a, k) If(m_T(a.Item1).Kind = "p"c AndAlso a.Item2 = a.Item1 + 1, m_T(a.Item1).Text.TrimStart("@"c), If(k < t.Columns.Count, t.Columns(k).ColumnName, ""))).ToList()
        End Function

        ''' <summary>The column a name means: "alias.column" of a query's row, or the table's own; Nothing if none.</summary>
        Private Function ColumnOf(table As DataTable, t As Token) As DataColumn
            Dim cols As DataColumnCollection = table.Columns
            If t.Qualifier IsNot Nothing AndAlso cols.Contains(t.Qualifier & "." & t.Text) Then Return cols(t.Qualifier & "." & t.Text)
            If cols.Contains(t.Text) Then Return cols(t.Text)
            If t.Qualifier IsNot Nothing AndAlso m_Held.Contains(t.Qualifier) Then Return Nothing
            ' unqualified, or qualified by a joined table the file lacks: the first table's that has it
            Return cols.Cast(Of DataColumn)().FirstOrDefault(Function(c) c.ColumnName.EndsWith("." & t.Text, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>CONVERT or CAST to a date, a number or text; a date as text by its style (102 yyyy.mm.dd, 103 dd/mm/yyyy, 104 dd.mm.yyyy, 114 hh:mi:ss:mmm).</summary>
        Private Shared Function Converted(v As Object, type As String, style As Object) As Object
            If v Is Unreadable OrElse style Is Unreadable OrElse IsNull(v) Then Return v
            Dim format As String = Nothing
            If Not IsNull(style) Then format = If(ToNumber(style) = 102, "yyyy.MM.dd", If(ToNumber(style) = 103, "dd/MM/yyyy", If(ToNumber(style) = 104, "dd.MM.yyyy", If(ToNumber(style) = 114, "HH:mm:ss:fff", Nothing))))
            Dim d As DateTime, n As Decimal? = ToNumber(v)
            Select Case type.ToUpperInvariant()
                Case "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME"
                    If format IsNot Nothing AndAlso TypeOf v Is String AndAlso DateTime.TryParseExact(CStr(v).Trim(), format, Invariant, DateTimeStyles.None, d) Then
                    ElseIf ToDate(v).HasValue Then
                        d = ToDate(v).Value
                    Else
                        Return Unreadable
                    End If
                    Return If(type.ToUpperInvariant() = "DATE", d.Date, d)
                Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                    Return If(n.HasValue, CObj(Decimal.Truncate(n.Value)), Unreadable)
                Case "DECIMAL", "NUMERIC", "FLOAT", "REAL", "MONEY"
                    Return If(n.HasValue, CObj(n.Value), Unreadable)
                Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR"
                    Return If(format IsNot Nothing AndAlso ToDate(v).HasValue AndAlso Not n.HasValue, ToDate(v).Value.ToString(format, Invariant), ToText(v))
            End Select
            Return Unreadable
        End Function

        ''' <summary>The first of the words at the level of the CASE that starts before s (nested CASE ... END skipped), else e.</summary>
        Private Function CaseWord(s As Integer, e As Integer, ParamArray words As String()) As Integer
            Dim depth As Integer = 0, i As Integer = s
            While i < e
                If depth = 0 AndAlso IsWord(i, words) Then Return i
                If IsWord(i, "CASE") Then depth += 1
                If IsWord(i, "END") Then depth -= 1
                i = If(IsOp(i, "("), MatchClose(i), i) + 1
            End While
            Return e
        End Function

        Private Shared Sub SetCell(row As DataRow, column As String, v As Object)
            ' A column the table lacks is added as text, so INSERT and UPDATE don't stop at an
            ' unknown column. SQL Server fails with an invalid column name.
            If Not row.Table.Columns.Contains(column) Then row.Table.Columns.Add(column, GetType(String))
            Dim c As DataColumn = row.Table.Columns(column)
            If IsNull(v) Then
                row(c) = DBNull.Value
            ElseIf c.DataType Is GetType(String) Then
                row(c) = ToText(v)
            ElseIf c.DataType Is GetType(Guid) AndAlso TypeOf v Is String Then
                row(c) = New Guid(CStr(v)) ' a uniqueidentifier given as text
            Else
                row(c) = Convert.ChangeType(If(TypeOf v Is Decimal AndAlso c.DataType Is GetType(Boolean), CObj(CDec(v) <> 0), v), c.DataType, Invariant)
            End If
        End Sub

        ' ---- comparison: as numbers, as dates, else as text ignoring case; a quoted string and a text (varchar
        ' with varchar) as text, unless both are dates ----
        Private Shared Function CompareValues(a As Object, b As Object, Optional quoted As Boolean = False) As Integer?
            If IsNull(a) OrElse IsNull(b) Then Return Nothing
            Dim x As Decimal? = ToNumber(a), y As Decimal? = ToNumber(b)
            Dim varchars As Boolean = quoted AndAlso TypeOf a Is String AndAlso TypeOf b Is String
            If x.HasValue AndAlso y.HasValue AndAlso Not varchars Then Return x.Value.CompareTo(y.Value)
            Dim d1 As DateTime? = ToDate(a), d2 As DateTime? = ToDate(b)
            ' two dates (varchars too; yyyymmdd ones, numbers as well, as numbers)
            If d1.HasValue AndAlso d2.HasValue Then Return If(x.HasValue AndAlso y.HasValue, x.Value.CompareTo(y.Value), d1.Value.CompareTo(d2.Value))
            Return Math.Sign(String.Compare(ToText(a).TrimEnd(), ToText(b).TrimEnd(), StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function IsNull(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Private Shared Function ToNumber(v As Object) As Decimal?
            If IsNull(v) OrElse TypeOf v Is DateTime Then Return Nothing
            If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
            If TypeOf v IsNot String Then
                Try
                    Return Convert.ToDecimal(v, Invariant)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Dim s As String = CStr(v).Trim(), n As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, Invariant, n) Then Return n
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1D
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0D
            Return Nothing
        End Function

        Private Shared Function ToDate(v As Object) As DateTime?
            If TypeOf v Is DateTime Then Return CDate(v)
            Dim d As DateTime
            If TypeOf v Is String AndAlso (DateTime.TryParse(CStr(v), Invariant, DateTimeStyles.None, d) OrElse
                                           DateTime.TryParse(CStr(v), German, DateTimeStyles.None, d) OrElse
                                           DateTime.TryParseExact(CStr(v).Trim(), "yyyyMMdd", Invariant, DateTimeStyles.None, d)) Then Return d
            Return Nothing
        End Function

        Private Shared Function ToText(v As Object) As String
            If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", Invariant)
            If TypeOf v Is Byte() Then Return Convert.ToBase64String(CType(v, Byte())) ' binary as a data file holds it
            Return Convert.ToString(v, Invariant)
        End Function

        ' ---- tokens ----
        Private Function IsWord(i As Integer, ParamArray words As String()) As Boolean
            Return i >= 0 AndAlso i < m_T.Count AndAlso m_T(i).Kind = "n"c AndAlso words.Any(Function(w) w.Equals(m_T(i).Text, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function IsOp(i As Integer, ParamArray ops As String()) As Boolean
            Return i >= 0 AndAlso i < m_T.Count AndAlso m_T(i).Kind = "o"c AndAlso ops.Contains(m_T(i).Text)
        End Function

        Private Function MatchClose(open As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = open To m_T.Count - 1
                If IsOp(i, "(") Then depth += 1
                If IsOp(i, ")") Then depth -= 1
                If depth = 0 Then Return i
            Next
            Return m_T.Count
        End Function

        ''' <summary>The first of the words at the outer level of s..e, or -1.</summary>
        Private Function FindWord(s As Integer, e As Integer, ParamArray words As String()) As Integer
            Dim i As Integer = s
            While i < e
                If IsWord(i, words) Then Return i
                i = If(IsOp(i, "("), MatchClose(i), i) + 1
            End While
            Return -1
        End Function

        ''' <summary>Where the first of the words stands at the outer level of s..e, else e.</summary>
        Private Function ClauseEnd(s As Integer, e As Integer, ParamArray words As String()) As Integer
            Dim at As Integer = FindWord(s, e, words)
            Return If(at < 0, e, at)
        End Function

        Private Function SplitCommas(s As Integer, e As Integer) As List(Of Tuple(Of Integer, Integer))
            Dim parts As New List(Of Tuple(Of Integer, Integer))
            If e < 0 Then e = m_T.Count
            Dim start As Integer = s, i As Integer = s
            While i < e
                If IsOp(i, ",") Then parts.Add(Tuple.Create(start, i)) : start = i + 1
                i = If(IsOp(i, "("), MatchClose(i), i) + 1
            End While
            If e > start Then parts.Add(Tuple.Create(start, e))
            Return parts
        End Function

        Private Function HasAggregate(s As Integer, e As Integer) As Boolean
            For i As Integer = s To e - 2
                If IsOp(i + 1, "(") AndAlso IsWord(i, Aggregates) Then Return True
                If IsOp(i, "(") AndAlso IsWord(i + 1, "SELECT") Then i = MatchClose(i)
            Next
            Return False
        End Function

        ''' <summary>The name a select item is given ("expr AS name" or "expr name"), or Nothing.</summary>
        Private Function ItemAlias(item As Tuple(Of Integer, Integer)) As String
            Dim last As Integer = item.Item2 - 1
            If last > item.Item1 AndAlso m_T(last).Kind = "n"c AndAlso Not IsWord(last, "END") AndAlso (IsWord(last - 1, "AS") OrElse IsOp(last - 1, ")") OrElse m_T(last - 1).Kind <> "o"c) Then Return m_T(last).Text
            Return Nothing
        End Function

        Private Function ExpressionEnd(item As Tuple(Of Integer, Integer)) As Integer
            If ItemAlias(item) Is Nothing Then Return item.Item2
            Return If(IsWord(item.Item2 - 2, "AS"), item.Item2 - 2, item.Item2 - 1)
        End Function

        Private Shared Function Tokenize(sql As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf sql.Substring(i).StartsWith("--") Then
                    i = If(sql.IndexOf(vbLf, i) < 0, sql.Length, sql.IndexOf(vbLf, i))
                ElseIf sql.Substring(i).StartsWith("/*") Then
                    i = If(sql.IndexOf("*/", i) < 0, sql.Length, sql.IndexOf("*/", i) + 2)
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                    i = sql.IndexOf("'"c, i) + 1
                    Dim text As New Text.StringBuilder()
                    While i < sql.Length AndAlso Not (sql(i) = "'"c AndAlso (i + 1 >= sql.Length OrElse sql(i + 1) <> "'"c))
                        text.Append(sql(i))
                        i += If(sql(i) = "'"c, 2, 1)
                    End While
                    i += 1
                    list.Add(New Token("s"c, text.ToString()))
                ElseIf Char.IsDigit(c) Then
                    Dim m As Match = Regex.Match(sql.Substring(i), "^\d+(\.\d+)?")
                    list.Add(New Token("d"c, m.Value))
                    i += m.Length
                ElseIf c = "@"c Then
                    Dim m As Match = Regex.Match(sql.Substring(i), "^@@?\w*")
                    list.Add(New Token("p"c, m.Value))
                    i += m.Length
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "["c Then
                    Dim m As Match = Regex.Match(sql.Substring(i), "^(?:\[(?:[^\]]|\]\])*\]|[\w#$]+)(?:\s*\.+\s*(?:\[(?:[^\]]|\]\])*\]|[\w#$]+|\*))*")
                    Dim q As Match = Regex.Match(m.Value, "(\[(?:[^\]]|\]\])*\]|[\w#$]+)\s*\.+\s*[^.\s]+$")
                    list.Add(New Token("n"c, If(m.Value.EndsWith("*"), "*", TORTERIODataSource.LastPart(m.Value))) With {.Qualifier = If(q.Success, TORTERIODataSource.LastPart(q.Groups(1).Value), Nothing)})
                    i += m.Length
                Else
                    Dim two As String = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                    Dim op As String = If({"<>", "!=", "<=", ">="}.Contains(two), two, c.ToString())
                    list.Add(New Token("o"c, op))
                    i += op.Length
                End If
            End While
            Return list
        End Function
    End Class

End Namespace
