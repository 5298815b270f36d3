' Stand-in for the host platform's ADECommon data-logging interface (DataInterface, Node,
' LogValueTypes, NodeTypes): log sources (ADE_SOURCES), nodes (ADE_NODES), node-to-HID assignments
' (ADE_NODE_HID) and logged values (ADE_VALUES), read from and written through the data source
' handed to InitDataSource, which sees what was written through it before.
Imports TORTERIO.XMLStructure

Namespace ADECommon
    Public Enum LogValueTypes
        [Integer]
        Real
        Value
        Time
    End Enum

    Public Enum NodeTypes
        Table
        Value
        Index
    End Enum

    Partial Public Class Node
        Public Property NodeId As Integer
        Public Property SourceId As Integer
        Public Property HID As String
    End Class

    Partial Public Class DataInterface
        Private Shared s_ds As TORTERIODataSource

        Public Shared Sub InitDataSource(ds As TORTERIODataSource)
            s_ds = ds
        End Sub

        Public Shared Function GetSourceId(sourceUid As Guid) As Integer
            Dim row As DataRow = s_ds.GetFirstRow("SELECT ID, SOURCE_UID FROM ADE_SOURCES WHERE SOURCE_UID = @uid", s_ds.GetNewParameter("@uid", sourceUid))
            If row Is Nothing Then Throw New ArgumentException("No ADE log source " & sourceUid.ToString())
            Return CInt(row("ID"))
        End Function

        ''' <summary>The id of the source's node of that name; a new node if there is none.</summary>
        Public Shared Function CreateNode(sourceId As Integer, name As String, unit As String, description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
            Dim found As DataRow = s_ds.GetFirstRow("SELECT ID, SOURCE_ID, NAME FROM ADE_NODES WHERE SOURCE_ID = @source AND NAME = @name", s_ds.GetNewParameter("@source", sourceId), s_ds.GetNewParameter("@name", name))
            If found IsNot Nothing Then Return CInt(found("ID"))
            Dim id As Integer = TORTERIO.BLL.FMCommon.GetMaxAutoIDFromTable(s_ds, "ADE_NODES", "ID") + 1
            s_ds.ExcecuteNonQuery("INSERT INTO ADE_NODES (ID, SOURCE_ID, NAME, UNIT, DESCRIPTION, VALUE_TYPE, NODE_TYPE) VALUES (@id, @source, @name, @unit, @descr, @vtype, @ntype)",
                                  s_ds.GetNewParameter("@id", id), s_ds.GetNewParameter("@source", sourceId), s_ds.GetNewParameter("@name", name), s_ds.GetNewParameter("@unit", unit),
                                  s_ds.GetNewParameter("@descr", description), s_ds.GetNewParameter("@vtype", valueType.ToString()), s_ds.GetNewParameter("@ntype", nodeType.ToString()))
            Return id
        End Function

        Public Shared Sub AssignNodeToHID(sourceId As Integer, nodeId As Integer, hid As String, assignType As Integer)
            Dim current As Node = GetAssignedNode(sourceId, hid, assignType)
            If current IsNot Nothing AndAlso current.NodeId = nodeId Then Return
            s_ds.ExcecuteNonQuery("INSERT INTO ADE_NODE_HID (SOURCE_ID, NODE_ID, HID, ASSIGN_TYPE) VALUES (@source, @node, @hid, @type)",
                                  s_ds.GetNewParameter("@source", sourceId), s_ds.GetNewParameter("@node", nodeId), s_ds.GetNewParameter("@hid", hid), s_ds.GetNewParameter("@type", assignType))
        End Sub

        ''' <summary>The node last assigned to the HID with that type, or Nothing.</summary>
        Public Shared Function GetAssignedNode(sourceId As Integer, hid As String, assignType As Integer) As Node
            Dim row As DataRow = s_ds.RunQuery("SELECT SOURCE_ID, NODE_ID, HID, ASSIGN_TYPE FROM ADE_NODE_HID WHERE SOURCE_ID = @source AND HID = @hid AND ASSIGN_TYPE = @type",
                                               s_ds.GetNewParameter("@source", sourceId), s_ds.GetNewParameter("@hid", hid), s_ds.GetNewParameter("@type", assignType)).Select().LastOrDefault()
            Return If(row Is Nothing, Nothing, New Node With {.NodeId = CInt(row("NODE_ID")), .SourceId = sourceId, .HID = hid})
        End Function

        Public Shared Sub SetNodeUnit(sourceUid As Guid, nodeId As Integer, unitId As Integer)
            s_ds.ExcecuteNonQuery("UPDATE ADE_NODES SET UNIT_ID = @unit WHERE ID = @id", s_ds.GetNewParameter("@unit", unitId), s_ds.GetNewParameter("@id", nodeId))
        End Sub

        Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, info As Object, timestamp As DateTime)
            s_ds.ExcecuteNonQuery("INSERT INTO ADE_VALUES (SOURCE_ID, NODE_ID, VALUE_TYPE, VALUE, INFO, TS) VALUES (@source, @node, @vtype, @value, @info, @ts)",
                                  s_ds.GetNewParameter("@source", sourceId), s_ds.GetNewParameter("@node", nodeId), s_ds.GetNewParameter("@vtype", valueType.ToString()),
                                  s_ds.GetNewParameter("@value", value), s_ds.GetNewParameter("@info", info), s_ds.GetNewParameter("@ts", timestamp))
        End Sub
    End Class
End Namespace
