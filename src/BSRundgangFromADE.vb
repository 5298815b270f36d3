' Reads new log values since the last processed sequence for each SourceId and NodeId and counts
' how often the value 200000 occurs per node. When that count reaches MTAlarmCount, it calls
' DBLayerWI.InsertMaintainInstance for the node's HID and resets the count. Execute reads all
' pending rows in one query and walks them in sequence order, remembering the highest sequence per
' node. It then writes those sequences back to T_ADE_LogValues_LastSequence, so the next run
' starts after them. Apart from that sequence table, T_ADE_LogValues_AlarmCount is the only state
' kept between runs.
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports DOX.Framework.Core.ModuleLayers.WI
Imports System.Workflow.ComponentModel.Design
Imports System.Workflow.Runtime
Imports System.Collections.Specialized

<Serializable()> _
Public Class BSRundgangFromADE
    Inherits Activity


    ''' <summary>
    ''' Defaults to 3. With that value, the third counted 200000 value for a node triggers the
    ''' insert in Execute.
    ''' </summary>
    Public Shared Shadows MTAlarmCountProperty As DependencyProperty = DependencyProperty.Register("MTAlarmCount", GetType(Integer), GetType(BSRundgangFromADE), New PropertyMetadata(3))
    <NonSerialized()>
    Private m_TagData As NameValueCollection = Nothing
    <DescriptionAttribute("Es werden eigene Meldetexte erstellt, wenn die gleiche Meldung MTAlarmCount mal hintereinander aufgelaufen ist."), _
    CategoryAttribute("Prüfzeitraum")> _
    Public Property MTAlarmCount() As Integer
        Get
            Return CInt(MyBase.GetValue(MTAlarmCountProperty))
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(MTAlarmCountProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs synchronously and always returns Closed. Without a DefaultConfigurationService it does
    ''' nothing at all.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim ConfSvc As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If ConfSvc IsNot Nothing Then
            Dim DS As TORTERIO.XMLStructure.TORTERIODataSource = ConfSvc.GetOrCreateDatasource("FM")
            Dim ACT As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            If ACT IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(ACT)
            End If

            Dim sql As String
            sql = "select val.*, node.DisplayName, node.ParentNodeId" + vbNewLine
            sql += "from Q_ADE_LogValues as val" + vbNewLine
            sql += "left join T_ADE_LogValues_LastSequence as ls on val.SourceId = ls.SourceId and val.NodeId = ls.NodeId" + vbNewLine
            sql += "inner join Q_ADE_Nodes as node on val.SourceId = node.SourceId and val.NodeId = node.NodeId" + vbNewLine
            ' The left join with ISNULL makes a node with no stored sequence start from 0, so all
            ' of its rows are read. The ordering gives each node's rows in ascending sequence.
            sql += "where val.Sequence > ISNULL(ls.Sequence,0)" + vbNewLine
            sql += "order by val.SourceId, val.NodeId, val.Sequence"

            Dim dt As DataTable = DS.RunQuery(sql)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' The key is "SourceId;NodeId". Rows arrive in ascending sequence, so the last
                ' assignment leaves the highest one: sequences 7, 8 and 9 for source 1, node 5 end
                ' as dict("1;5") = 9.
                Dim dict As New Dictionary(Of String, Integer)
                Dim sqlCount As String = "SELECT * FROM T_ADE_LogValues_AlarmCount WHERE SourceId = @sid AND NodeId = @nid"
                For Each dr As DataRow In dt.Rows
                    If Not dict.ContainsKey(dr("SourceId").ToString() & ";" & dr("NodeId").ToString()) Then
                        dict.Add(dr("SourceId").ToString() & ";" & dr("NodeId").ToString(), CInt(dr("Sequence")))
                    Else
                        dict(dr("SourceId").ToString() & ";" & dr("NodeId").ToString()) = CInt(dr("Sequence"))
                    End If

                    If Not IsDBNull(dr("ValueInt")) Then
                        If dr("ValueInt") = 100000 Then
                            ' Searches only the rows of this batch for a child node row
                            ' (ParentNodeId equal to this NodeId) that has the same sequence.
                            Dim selRows = dt.Select("SourceId = " & dr("SourceId") & " AND ParentNodeId = " & dr("NodeId") & " AND Sequence = " & dr("Sequence"))
                            If selRows.Length > 0 AndAlso Not IsDBNull(selRows(0)("ValueString")) Then
                                ' Runs of five spaces become tabs before the split, so either
                                ' separator yields the fields. At least three fields are required.
                                Dim parse = selRows(0)("ValueString").ToString().Replace("     ", vbTab).Split(vbTab)

                                If parse.Length >= 3 Then
                                    Dim alarmCode = parse(0)
                                    Dim alarmText = parse(1)
                                    Dim alarmDate = parse(2)
                                End If
                            End If
                        End If
                        If dr("ValueInt") = 200000 Then
                            ' Per-node counter. With no row, a row with Count 1 is inserted;
                            ' otherwise Count rises by one until it equals MTAlarmCount - 1. With
                            ' MTAlarmCount 3 the counts go 1, 2, then the third hit finds 2, fires
                            ' and resets to 0, so the next firing needs three more hits.
                            Dim dtCount = DS.RunQuery(sqlCount, DS.GetNewParameter("@sid", dr("SourceId")), DS.GetNewParameter("@nid", dr("NodeId")))
                            If dtCount.Rows.Count > 0 Then
                                If dtCount.Rows(0)("Count") = MTAlarmCount - 1 Then
                                    Dim sqlHID As String = "SELECT HID FROM Q_ADE_NodesHID_Assign WHERE SourceId = @sid AND NodeId = @nid"
                                    ' The insert is skipped when no HID is assigned to the node,
                                    ' but the counter is reset to 0 in either case.
                                    Dim oHid = DS.GetValue(sqlHID, DS.GetNewParameter("@sid", dr("SourceId")), DS.GetNewParameter("@nid", dr("NodeId")))
                                    Dim sHid As String = If(oHid IsNot Nothing, oHid.ToString(), String.Empty)
                                    If sHid <> String.Empty Then
                                        DBLayerWI.InsertMaintainInstance(DS, New Guid("89d08b81-cf87-4d12-aac6-30b0abeb985b"), sHid, Now, Now, Now, String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), -1)
                                    End If
                                    DS.ExcecuteNonQuery("UPDATE T_ADE_LogValues_AlarmCount SET Count = 0 WHERE SourceId = @sid AND NodeId = @nid",
                                                        DS.GetNewParameter("@sid", dr("SourceId")), DS.GetNewParameter("@nid", dr("NodeId")))
                                Else
                                    DS.ExcecuteNonQuery("UPDATE T_ADE_LogValues_AlarmCount SET Count = Count + 1 WHERE SourceId = @sid AND NodeId = @nid",
                                                        DS.GetNewParameter("@sid", dr("SourceId")), DS.GetNewParameter("@nid", dr("NodeId")))
                                End If
                            Else
                                DS.ExcecuteNonQuery("INSERT INTO T_ADE_LogValues_AlarmCount (SourceId, NodeId, Count) VALUES (@sid, @nid, 1)",
                                                    DS.GetNewParameter("@sid", dr("SourceId")), DS.GetNewParameter("@nid", dr("NodeId")))
                            End If
                        End If
                    End If
                Next

                ' Delete and insert are sent as one command per node, replacing any stored
                ' sequence with the highest one read in this run.
                Dim sqlDel As String = "DELETE FROM T_ADE_LogValues_LastSequence WHERE SourceId = @sid AND NodeId = @nid"
                Dim sqlIns As String = "INSERT INTO T_ADE_LogValues_LastSequence (SourceId, NodeId, Sequence) VALUES (@sid, @nid, @seq)"
                For Each oKey In dict
                    ' Splitting on ";" recovers SourceId and NodeId from the key built in the
                    ' first loop.
                    Dim ar = oKey.Key.Split(";")
                    Dim sid = ar(0)
                    Dim nid = ar(1)
                    DS.ExcecuteNonQuery(sqlDel & vbNewLine & sqlIns, DS.GetNewParameter("@sid", sid), DS.GetNewParameter("@nid", nid), DS.GetNewParameter("@seq", oKey.Value))
                Next
            End If
        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
