' Stand-in for the host platform's ADECommon data-logging interface, its log sources and bulk
' value import (CreateLogSource, Node with name/display name, BeginBulkInsert/BulkCreateRow/
' BulkInsert/EndBulkInsert): sources go to ADE_SOURCES, values to ADE_VALUES (one parameterised
' INSERT per row), each node's last sequence to ADE_NODES, all through the data source handed to
' InitDataSource; a node's first sequence follows the highest one the data source holds for it.
Imports System.Data.Common

Namespace ADECommon
    Partial Public Class Node
        Public Property Name As String
        Public Property DisplayName As String
        Public Property Unit As String
        Public Property NodeType As NodeTypes
        Public Property ValueType As LogValueTypes

        Public Sub New()
        End Sub

        Public Sub New(sourceId As Integer, name As String, displayName As String, unit As String, nodeType As NodeTypes)
            Me.SourceId = sourceId : Me.Name = name : Me.DisplayName = displayName : Me.Unit = unit : Me.NodeType = nodeType
        End Sub
    End Class

    Partial Public Class DataInterface
        Public Class BulkNodeInfo
            Public Property Sequence As Integer
        End Class

        Private Shared s_Bulk As Dictionary(Of Node, BulkNodeInfo)

        Public Shared Function CreateLogSource(name As String, valueType As LogValueTypes, description As String, sourceUid As Guid) As Integer
            Dim known As DataRow = s_ds.GetFirstRow("SELECT ID, SOURCE_UID FROM ADE_SOURCES WHERE SOURCE_UID = @uid", s_ds.GetNewParameter("@uid", sourceUid))
            If known IsNot Nothing Then Return CInt(known("ID"))
            Dim id As Integer = TORTERIO.BLL.FMCommon.GetMaxAutoIDFromTable(s_ds, "ADE_SOURCES", "ID") + 1
            s_ds.ExcecuteNonQuery("INSERT INTO ADE_SOURCES (ID, SOURCE_UID, NAME, VALUE_TYPE, DESCRIPTION) VALUES (@id, @uid, @name, @vtype, @descr)",
                                  s_ds.GetNewParameter("@id", id), s_ds.GetNewParameter("@uid", sourceUid), s_ds.GetNewParameter("@name", name),
                                  s_ds.GetNewParameter("@vtype", valueType.ToString()), s_ds.GetNewParameter("@descr", description))
            Return id
        End Function

        Public Shared Function CreateNode(node As Node) As Integer
            Return CreateNode(node.SourceId, node.Name, node.Unit, node.DisplayName, node.ValueType, node.NodeType)
        End Function

        Public Shared Function BulkCreateTable() As DataTable
            Dim t As New DataTable("ADE_VALUES")
            t.Columns.Add("SOURCE_ID", GetType(Integer))
            t.Columns.Add("NODE_ID", GetType(Integer))
            t.Columns.Add("SEQUENCE", GetType(Integer))
            t.Columns.Add("VALUE", GetType(Double))
            t.Columns.Add("TS", GetType(DateTime))
            Return t
        End Function

        ''' <summary>Each node's bulk state; its sequence starts at the highest stored one.</summary>
        Public Shared Function BeginBulkInsert(nodes As IEnumerable(Of Node)) As Dictionary(Of Node, BulkNodeInfo)
            Dim stored As DataRow() = s_ds.RunQuery("SELECT SOURCE_ID, NODE_ID, MAX(SEQUENCE) AS SEQUENCE FROM ADE_VALUES GROUP BY SOURCE_ID, NODE_ID").Select()
            s_Bulk = New Dictionary(Of Node, BulkNodeInfo)
            For Each n As Node In nodes
                Dim last As Integer = stored.Where(Function(r) r.Table.Columns.Contains("SEQUENCE") AndAlso CInt(r("SOURCE_ID")) = n.SourceId AndAlso CInt(r("NODE_ID")) = n.NodeId).
                    Select(Function(r) CInt(r("SEQUENCE"))).DefaultIfEmpty(0).Max()
                s_Bulk(n) = New BulkNodeInfo With {.Sequence = last}
            Next
            Return s_Bulk
        End Function

        Public Shared Sub BulkCreateRow(table As DataTable, sourceId As Integer, nodeId As Integer, sequence As Integer, value As Double, timestamp As DateTime)
            table.Rows.Add(sourceId, nodeId, sequence, value, timestamp)
        End Sub

        Public Shared Sub BulkInsert(tableName As String, table As DataTable)
            For Each r As DataRow In table.Rows
                s_ds.ExcecuteNonQuery("INSERT INTO " & tableName & " (SOURCE_ID, NODE_ID, SEQUENCE, VALUE, TS) VALUES (@source, @node, @seq, @value, @ts)",
                                      s_ds.GetNewParameter("@source", r("SOURCE_ID")), s_ds.GetNewParameter("@node", r("NODE_ID")), s_ds.GetNewParameter("@seq", r("SEQUENCE")),
                                      s_ds.GetNewParameter("@value", r("VALUE")), s_ds.GetNewParameter("@ts", r("TS")))
            Next
        End Sub

        ''' <summary>Stores each node's last sequence and ends the bulk insert; without one it does nothing.</summary>
        Public Shared Sub EndBulkInsert()
            If s_Bulk Is Nothing Then Return
            For Each kv As KeyValuePair(Of Node, BulkNodeInfo) In s_Bulk
                s_ds.ExcecuteNonQuery("UPDATE ADE_NODES SET LAST_SEQUENCE = @seq WHERE ID = @id", s_ds.GetNewParameter("@seq", kv.Value.Sequence), s_ds.GetNewParameter("@id", kv.Key.NodeId))
            Next
            s_Bulk = Nothing
        End Sub
    End Class
End Namespace
