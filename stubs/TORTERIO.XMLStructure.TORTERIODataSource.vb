' Stand-in for the host platform's TORTERIO.XMLStructure.TORTERIODataSource and TORTERIOSqlServerDS
' (SQL Server data access). No database engine runs here: the "database" is a DataSet read with
' DataSet.ReadXml from <server>/<database>.xml (relative to the working folder; no file = empty
' database). A query answers with a copy of the DataSet table named by the statement (first name
' after FROM, or the procedure's name, or for a statement without FROM the first dbo. function it
' calls, else the function it SELECTs; schema prefix and brackets dropped, case ignored), with no
' filtering and no joins. Every statement is logged through log4net (INFO) with its parameters;
' non-queries change nothing and return 1. Transactions, open/close and time-outs are plain state.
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

        Private m_Data As DataSet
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
            Return Answer(If(FirstMatch(FromName, sql), If(FirstMatch(DboFunctionName, sql), FirstMatch(FunctionName, sql))))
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

        ''' <summary>The given column of the first row of the answer, or Nothing.</summary>
        Public Function GetValue(sql As String, column As Integer) As Object
            Return CellOf(RunQuery(sql), column)
        End Function

        Public Function GetFirstRow(sql As String, ParamArray params As DbParameter()) As DataRow
            Dim t As DataTable = RunQuery(sql, params)
            Return If(t.Rows.Count > 0, t.Rows(0), Nothing)
        End Function

        Public Function ExcecuteProcedureQuery(name As String, ParamArray params As DbParameter()) As DataTable
            LogStatement("EXEC " & name, params)
            Return Answer(FirstMatch(ProcName, name))
        End Function

        Public Function ExcecuteProcedureQuerySetTimeOut(name As String, timeout As Integer, ParamArray params As DbParameter()) As DataTable
            Return ExcecuteProcedureQuery(name, params)
        End Function

        ' ---- non-queries: logged, change nothing ----
        Public Function ExcecuteNonQuery(sql As String, ParamArray params As DbParameter()) As Integer
            LogStatement(sql, params)
            Return 1
        End Function

        Public Function ExcecuteProcedure(name As String, ParamArray params As DbParameter()) As Integer
            LogStatement("EXEC " & name, params)
            Return 1
        End Function

        ' ---- plain state ----
        Public Function BeginTransaction() As DbTransaction
            LogStatement("BEGIN TRANSACTION", Nothing)
            m_HasTransaction = True
            Return Nothing
        End Function

        Public Sub CommitTransaction()
            LogStatement("COMMIT TRANSACTION", Nothing)
            m_HasTransaction = False
        End Sub

        Public Sub RollbackTransaction()
            LogStatement("ROLLBACK TRANSACTION", Nothing)
            m_HasTransaction = False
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

        Private Shared Function LastPart(name As String) As String
            Dim ps As MatchCollection = Parts.Matches(If(name, ""))
            If ps.Count = 0 Then Return If(name, "")
            Dim p As String = ps(ps.Count - 1).Value
            If p.StartsWith("[") Then p = p.Substring(1, p.Length - 2).Replace("]]", "]")
            Return p
        End Function

        Private Function Answer(tableName As String) As DataTable
            If tableName Is Nothing Then Return New DataTable()
            For Each t As DataTable In Database.Tables
                If String.Equals(LastPart(t.TableName), tableName, StringComparison.OrdinalIgnoreCase) Then Return t.Copy()
            Next
            Return New DataTable(tableName)
        End Function

        Private ReadOnly Property Database As DataSet
            Get
                If m_Data Is Nothing Then
                    m_Data = New DataSet()
                    Dim file As String = DataFile
                    If Not String.IsNullOrEmpty(file) AndAlso IO.File.Exists(file) Then
                        m_Data.ReadXml(file) ' XmlReadMode.Auto: inline schema if any, else inferred
                        Log.Debug(String.Format("Database {0}: {1} table(s)", file, m_Data.Tables.Count))
                    Else
                        Log.Debug(String.Format("Database {0} not found: empty database", file))
                    End If
                End If
                Return m_Data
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
        Private ReadOnly m_User As String
        Private ReadOnly m_Password As String
        Private m_Connection As SqlConnection
        Private m_ConnectionString As String

        ''' <summary>A full connection string; when set it replaces server, database and login.</summary>
        Public Property LocalDBConnStr As String
        Public Property MaxPoolSize As Integer = 100

        Public Sub New()
        End Sub

        Public Sub New(server As String, database As String)
            m_Server = server
            m_Database = database
        End Sub

        Public Sub New(server As String, database As String, user As String, password As String)
            Me.New(server, database)
            m_User = user
            m_Password = password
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

        ''' <summary>A SqlConnection built from the settings; the stand-in never opens it.</summary>
        Public Overrides ReadOnly Property Connection As DbConnection
            Get
                Dim cs As String = LocalDBConnStr
                If String.IsNullOrEmpty(cs) Then
                    Dim b As New SqlConnectionStringBuilder()
                    If m_Server IsNot Nothing Then b.DataSource = m_Server
                    If m_Database IsNot Nothing Then b.InitialCatalog = m_Database
                    If m_User Is Nothing Then
                        b.IntegratedSecurity = True
                    Else
                        b.UserID = m_User
                        b.Password = If(m_Password, "")
                    End If
                    If MaxPoolSize > 0 Then b.MaxPoolSize = MaxPoolSize
                    cs = b.ConnectionString
                End If
                If m_Connection Is Nothing OrElse m_ConnectionString <> cs Then
                    m_Connection = New SqlConnection(cs)
                    m_ConnectionString = cs
                End If
                Return m_Connection
            End Get
        End Property

        Public Overrides Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function
    End Class

End Namespace
