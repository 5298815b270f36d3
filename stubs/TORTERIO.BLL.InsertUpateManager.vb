' Stand-in for the host platform's TORTERIO.BLL.InsertUpateManager (sic): collects column values
' and WHERE conditions for one table and sends a parameterised INSERT or UPDATE through the data
' source's ExcecuteNonQuery, with parameters from its GetNewParameter (so the data source logs it).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Public Class InsertUpateManager

        Public Enum Mode
            INSERT
            UPDATE
        End Enum

        Private ReadOnly m_ds As TORTERIODataSource
        Private ReadOnly m_Table As String

        ''' <summary>Column name to parameter, in the order added (SET / VALUES list).</summary>
        Public ReadOnly Property DataParameters As New List(Of KeyValuePair(Of String, DbParameter))
        ''' <summary>Column name to parameter for the WHERE clause of an update.</summary>
        Public ReadOnly Property WhereParameters As New List(Of KeyValuePair(Of String, DbParameter))

        Public Sub New(ds As TORTERIODataSource, tableName As String)
            m_ds = ds
            m_Table = tableName
        End Sub

        Public Sub AddDataParameter(column As String, value As Object)
            AddDataParameter(column, ParamName(column), value)
        End Sub

        Public Sub AddDataParameter(column As String, parameterName As String, value As Object)
            Put(DataParameters, column, parameterName, value)
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            Put(WhereParameters, column, "w_" & ParamName(column), value)
        End Sub

        ''' <summary>A key column: a value to insert in INSERT mode, a WHERE condition in UPDATE mode.</summary>
        Public Sub AddConditionalParameter(column As String, value As Object, action As Mode)
            If action = Mode.INSERT Then AddDataParameter(column, value) Else AddWhereParameter(column, value)
        End Sub

        ''' <summary>Creation stamp: CRDAT = now, CRUID = user.</summary>
        Public Sub AddCRParameters(Optional userId As Object = 0)
            AddDataParameter("CRDAT", DateTime.Now)
            AddDataParameter("CRUID", userId)
        End Sub

        ''' <summary>Change stamp: CHDAT = now, CHUID = user.</summary>
        Public Sub AddCHParameters(Optional userId As Object = 0)
            AddDataParameter("CHDAT", DateTime.Now)
            AddDataParameter("CHUID", userId)
        End Sub

        Public Function PerformInsert() As Integer
            Dim sql As String = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", m_Table,
                String.Join(", ", DataParameters.Select(Function(p) Quote(p.Key))),
                String.Join(", ", DataParameters.Select(Function(p) p.Value.ParameterName)))
            Return m_ds.ExcecuteNonQuery(sql, DataParameters.Select(Function(p) p.Value).ToArray())
        End Function

        Public Function PerformUpdate() As Integer
            Dim sql As String = String.Format("UPDATE {0} SET {1}", m_Table,
                String.Join(", ", DataParameters.Select(Function(p) Quote(p.Key) & "=" & p.Value.ParameterName)))
            If WhereParameters.Count > 0 Then
                sql &= " WHERE " & String.Join(" AND ", WhereParameters.Select(Function(p) Quote(p.Key) & "=" & p.Value.ParameterName))
            End If
            Return m_ds.ExcecuteNonQuery(sql, DataParameters.Concat(WhereParameters).Select(Function(p) p.Value).ToArray())
        End Function

        ''' <summary>INSERT or UPDATE by mode; with addUserStamps the CR (insert) or CH (update)
        ''' stamp for userId is added first.</summary>
        Public Function PerformMode(action As Mode, addUserStamps As Boolean, userId As Integer) As Integer
            If action = Mode.INSERT Then
                If addUserStamps Then AddCRParameters(userId)
                Return PerformInsert()
            End If
            If addUserStamps Then AddCHParameters(userId)
            Return PerformUpdate()
        End Function

        Private Sub Put(list As List(Of KeyValuePair(Of String, DbParameter)), column As String, parameterName As String, value As Object)
            If Not parameterName.StartsWith("@") Then parameterName = "@" & parameterName
            Dim entry As New KeyValuePair(Of String, DbParameter)(column, m_ds.GetNewParameter(parameterName, value))
            Dim i As Integer = list.FindIndex(Function(p) String.Equals(p.Key, column, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then list(i) = entry Else list.Add(entry)
        End Sub

        Private Shared Function ParamName(column As String) As String
            Return Regex.Replace(column, "\W", "_")
        End Function

        Private Shared Function Quote(column As String) As String
            Return If(Regex.IsMatch(column, "^[A-Za-z_][\w]*$"), column, "[" & column.Replace("]", "]]") & "]")
        End Function
    End Class

End Namespace
