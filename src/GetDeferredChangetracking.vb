' Drains the deferred change-tracking queue table into the T_FM_CHANGETRACKING table, turning each
' queued trigger capture into one row per changed column. Execute works in batches. Each batch
' reads up to 1000 queued rows together with their primary-key column names and splits the
' inserted and deleted XML into per-record elements keyed by GetPrimaryKeyFromXElem. It then
' decodes the ColumnsUpdated bitmask into column ordinals and maps them to names through a
' per-batch schema cache. Values read through GetXMLValue are compared and filtered by action,
' then bulk-copied out; only after that is the processed AuditID range deleted from the queue.
Imports System.Data.SqlClient

''' <summary>
''' Gets the Deferred Changetracking Commands
''' </summary>
<Serializable()> _
Public Class GetDeferredChangetracking
    Inherits System.Workflow.ComponentModel.Activity

    Public Enum ChangeAction
        [Undetermined] = &H0
        U = &H1
        I = &H2
        D = &H3
    End Enum

    ''' <summary>
    ''' Assigned anew at the start of each Execute and excluded from serialization of the activity.
    ''' </summary>
    <System.NonSerialized()>
    Friend Log As log4net.ILog

    <System.NonSerialized()>
    Const XmlSplit As String = "TORTERIO_XML_SPLIT"
    <System.NonSerialized()>
    Const DBNULL_Str = "DBNULL"

    ''' <summary>
    ''' Without the configuration service nothing is read or written and the activity simply closes.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim config As DefaultConfigurationService
        config = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)

        If Not config Is Nothing Then
            Dim ds As XMLStructure.TORTERIODataSource = config.GetOrCreateDatasource("FM")

            Me.Log = log4net.LogManager.GetLogger(GetType(Wartung))

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)

            Dim i As Int32 = 0

            Dim count As Object = ds.GetValue("select count(*) from T_FM_CHANGETRACKING_DEFERRED")
            ' At most 100 batches per call. The count is re-read after every batch, including
            ' failed ones, so a batch that throws leaves its rows queued and still counts against
            ' the cap.
            While count > 0 AndAlso i < 100
                i += 1
                ' Zero means not yet set; the first and last AuditID processed bound the range
                ' deleted after the bulk copy.
                Dim beginAuditID As Int32 = 0
                Dim endAuditID As Int32 = 0

                Try
                    ' Staging table whose name and column names must match the destination,
                    ' because the bulk copy uses both directly.
                    Dim dt As DataTable = New DataTable("T_FM_CHANGETRACKING")
                    dt.Columns.Add("Type", GetType(String))
                    dt.Columns.Add("TableName", GetType(String))
                    dt.Columns.Add("PrimaryKeyField", GetType(String))
                    dt.Columns.Add("PrimaryKeyValue", GetType(String))
                    dt.Columns.Add("FieldName", GetType(String))
                    dt.Columns.Add("OldValue", GetType(String))
                    dt.Columns.Add("NewValue", GetType(String))
                    dt.Columns.Add("UpdateDate", GetType(DateTime))
                    dt.Columns.Add("UserName", GetType(String))

                    Dim sqlstr As String = ""

                    ' Collects every primary-key column of every table, numbered from 1 by ordinal
                    ' position within its key.
                    sqlstr &= "declare @tab table (TABLE_NAME nvarchar(500),TABLE_SCHEMA nvarchar(500),CONSTRAINT_NAME nvarchar(500),COLUMN_NAME nvarchar(500),KEYNUM int)" & vbCrLf
                    sqlstr &= vbCrLf
                    sqlstr &= "insert into @tab" & vbCrLf
                    sqlstr &= "select c.TABLE_NAME,c.TABLE_SCHEMA,c.CONSTRAINT_NAME,c.COLUMN_NAME,ROW_NUMBER() OVER (PARTITION BY c.TABLE_SCHEMA,c.TABLE_NAME ORDER BY c.ORDINAL_POSITION) as KEYNUM" & vbCrLf
                    sqlstr &= "from INFORMATION_SCHEMA.TABLE_CONSTRAINTS as pk" & vbCrLf
                    sqlstr &= "inner join INFORMATION_SCHEMA.KEY_COLUMN_USAGE as c on pk.TABLE_NAME = c.TABLE_NAME and pk.TABLE_SCHEMA = c.TABLE_SCHEMA and pk.CONSTRAINT_NAME = c.CONSTRAINT_NAME" & vbCrLf
                    sqlstr &= "where pk.CONSTRAINT_TYPE = 'PRIMARY KEY'" & vbCrLf
                    sqlstr &= vbCrLf
                    ' The inner join on key column 1 drops queue rows whose table has no primary
                    ' key. Left joins 2 to 6 leave PrimaryKeyField2..6 null when the key is
                    ' shorter, and key columns beyond the sixth are not picked up. Ordering by
                    ' AuditID makes the processed rows a contiguous prefix, which the range delete
                    ' relies on.
                    sqlstr &= "select top 1000 defer.*,pk.COLUMN_NAME as PrimaryKeyField " & vbCrLf
                    sqlstr &= ",pk2.COLUMN_NAME as PrimaryKeyField2" & vbCrLf
                    sqlstr &= ",pk3.COLUMN_NAME as PrimaryKeyField3" & vbCrLf
                    sqlstr &= ",pk4.COLUMN_NAME as PrimaryKeyField4" & vbCrLf
                    sqlstr &= ",pk5.COLUMN_NAME as PrimaryKeyField5" & vbCrLf
                    sqlstr &= ",pk6.COLUMN_NAME as PrimaryKeyField6" & vbCrLf
                    sqlstr &= "from T_FM_CHANGETRACKING_DEFERRED as defer" & vbCrLf
                    sqlstr &= "inner join (select * from @tab where KEYNUM=1) pk on defer.TableName = pk.TABLE_NAME and defer.TableSchema = pk.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "left join (select * from @tab where KEYNUM=2) pk2 on defer.TableName = pk2.TABLE_NAME and defer.TableSchema = pk2.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "left join (select * from @tab where KEYNUM=3) pk3 on defer.TableName = pk3.TABLE_NAME and defer.TableSchema = pk3.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "left join (select * from @tab where KEYNUM=4) pk4 on defer.TableName = pk4.TABLE_NAME and defer.TableSchema = pk4.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "left join (select * from @tab where KEYNUM=5) pk5 on defer.TableName = pk5.TABLE_NAME and defer.TableSchema = pk5.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "left join (select * from @tab where KEYNUM=6) pk6 on defer.TableName = pk6.TABLE_NAME and defer.TableSchema = pk6.TABLE_SCHEMA" & vbCrLf
                    sqlstr &= "order by defer.AuditID" & vbCrLf

                    Dim dtswd As DataTable = ds.RunQuery(sqlstr)
                    If Not dtswd Is Nothing AndAlso dtswd.Rows.Count > 0 Then
                        ' Caches an ordinal-to-column-name map per schema.table for the whole
                        ' batch, so INFORMATION_SCHEMA.COLUMNS is queried once per table.
                        Dim dicSchemaMap As New Dictionary(Of String, Dictionary(Of Int32, String))
                        For Each drswd As DataRow In dtswd.Rows
                            ' Per queued row: the after and before images keyed by composite key
                            ' value, plus the union of keys seen in either image.
                            Dim dicNewValueByPKValue As New Dictionary(Of String, XElement)
                            Dim dicOldValueByPKValue As New Dictionary(Of String, XElement)
                            Dim setPKOfAllRecords As New HashSet(Of String)

                            Dim tableName As Object = drswd("TableSchema") & "." & drswd("TableName")

                            Dim actionComit As ChangeAction = ChangeAction.Undetermined

                            If beginAuditID = 0 Then
                                beginAuditID = CInt(drswd("AuditID"))
                            End If
                            ' Rows arrive in AuditID order, so this ends as the highest ID handled
                            ' before any early exit.
                            endAuditID = CInt(drswd("AuditID"))
                            If Not IsDBNull(drswd("DataInserted")) AndAlso IsDBNull(drswd("DataDeleted")) Then
                                actionComit = ChangeAction.I
                            ElseIf Not IsDBNull(drswd("DataInserted")) AndAlso Not IsDBNull(drswd("DataDeleted")) Then
                                actionComit = ChangeAction.U
                            ElseIf IsDBNull(drswd("DataInserted")) AndAlso Not IsDBNull(drswd("DataDeleted")) Then
                                actionComit = ChangeAction.D
                            End If
                            If Not IsDBNull(drswd("DataInserted")) Then
                                ' DataInserted holds back-to-back inserted elements; the marker
                                ' separates them so each parses alone, e.g.
                                ' "<inserted>a</inserted><inserted>b</inserted>" becomes two
                                ' fragments.
                                Dim xmlArray() As String = Split(drswd("DataInserted").ToString.Replace("</inserted><inserted>", "</inserted>" & XmlSplit & "<inserted>"), XmlSplit, -1, CompareMethod.Text)
                                For nr As Integer = 0 To xmlArray.Length - 1

                                    Dim xelem As XElement = XElement.Parse(xmlArray(nr))
                                    Dim pk_Value As String = GetPrimaryKeyFromXElem(xelem, drswd)
                                    ' A second record with the same key value throws on Add, which
                                    ' the outer Catch turns into a logged failure of the whole
                                    ' batch.
                                    dicNewValueByPKValue.Add(pk_Value, xelem)
                                    If Not setPKOfAllRecords.Contains(pk_Value) Then
                                        setPKOfAllRecords.Add(pk_Value)
                                    End If
                                Next
                            End If

                            If Not IsDBNull(drswd("DataDeleted")) Then
                                ' Same splitting for the before-image; for an update, a key
                                ' present in both dictionaries pairs its old and new values.
                                Dim xmlArray() As String = Split(drswd("DataDeleted").ToString.Replace("</deleted><deleted>", "</deleted>" & XmlSplit & "<deleted>"), XmlSplit, -1, CompareMethod.Text)
                                For nr As Integer = 0 To xmlArray.Length - 1
                                    Dim xelem As XElement = XElement.Parse(xmlArray(nr))
                                    Dim pk_Value As String = GetPrimaryKeyFromXElem(xelem, drswd)
                                    dicOldValueByPKValue.Add(pk_Value, xelem)
                                    If Not setPKOfAllRecords.Contains(pk_Value) Then
                                        setPKOfAllRecords.Add(pk_Value)
                                    End If
                                Next
                            End If

                            If actionComit <> ChangeAction.Undetermined Then
                                ' A key found in only one image gets Nothing for the other, so
                                ' GetXMLValue yields DBNull on that side.
                                For Each pk_Value As String In setPKOfAllRecords

                                    Dim newXmlElement As XElement = Nothing
                                    Dim oldXmlElement As XElement = Nothing
                                    If dicNewValueByPKValue.ContainsKey(pk_Value) Then
                                        newXmlElement = dicNewValueByPKValue(pk_Value)
                                    End If
                                    If dicOldValueByPKValue.ContainsKey(pk_Value) Then
                                        oldXmlElement = dicOldValueByPKValue(pk_Value)
                                    End If


                                    Dim lstPropertyUpdates As New List(Of Integer)

                                    ' In ColumnsUpdated, bit value 2^k in byte b stands for column
                                    ' ordinal b*8+k+1. For example, bytes &H05 and &H02 give
                                    ' ordinals 1 and 3 from the first byte and 10 from the second.
                                    Dim bits As Byte() = CType(drswd("ColumnsUpdated"), Byte())
                                    For bytePos As Int32 = 0 To bits.Length - 1
                                        Dim fillBits As Byte = bits(bytePos)
                                        If (fillBits And 1) = 1 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 1)
                                        End If
                                        If (fillBits And 2) = 2 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 2)
                                        End If
                                        If (fillBits And 4) = 4 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 3)
                                        End If
                                        If (fillBits And 8) = 8 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 4)
                                        End If
                                        If (fillBits And 16) = 16 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 5)
                                        End If
                                        If (fillBits And 32) = 32 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 6)
                                        End If
                                        If (fillBits And 64) = 64 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 7)
                                        End If
                                        If (fillBits And 128) = 128 Then
                                            lstPropertyUpdates.Add(bytePos * 8 + 8)
                                        End If
                                    Next

                                    ' If the column query returns Nothing, the table is not
                                    ' cached, no rows are produced for it, and the query runs
                                    ' again for the next key.
                                    If Not dicSchemaMap.ContainsKey(tableName) Then
                                        Dim dicSchema As New Dictionary(Of Int32, String)

                                        Dim sqlstrTable = "Select COLUMN_NAME,ORDINAL_POSITION from INFORMATION_SCHEMA.COLUMNS where TABLE_SCHEMA + '.' + TABLE_NAME='" & CStr(tableName).Replace("'", "''") & "'"
                                        Dim dtTable = ds.RunQuery(sqlstrTable)
                                        If Not dtTable Is Nothing Then
                                            For Each dr As DataRow In dtTable.Rows
                                                dicSchema.Add(CInt(dr("ORDINAL_POSITION")), CStr(dr("COLUMN_NAME")))
                                            Next
                                            dicSchemaMap.Add(tableName, dicSchema)
                                        End If

                                    End If

                                    If dicSchemaMap.ContainsKey(tableName) Then
                                        For Each property_Position As Integer In dicSchemaMap(tableName).Keys
                                            ' Deletes record every column of the before-image
                                            ' regardless of the bitmask; inserts and updates
                                            ' record only the flagged ordinals.
                                            If lstPropertyUpdates.Contains(property_Position) OrElse actionComit = ChangeAction.D Then

                                                Dim property_Name As String = dicSchemaMap(tableName)(property_Position)
                                                Dim value_old = GetXMLValue(oldXmlElement, XName.Get(property_Name))
                                                Dim value_new = GetXMLValue(newXmlElement, XName.Get(property_Name))

                                                ' Both values are cut to their first 2000 characters
                                                ' before comparison and storage.
                                                If Not IsDBNull(value_old) Then
                                                    value_old = If(CStr(value_old).Length > 2000, value_old.Substring(0, 2000), value_old)
                                                End If
                                                If Not IsDBNull(value_new) Then
                                                    value_new = If(CStr(value_new).Length > 2000, value_new.Substring(0, 2000), value_new)
                                                End If

                                                ' Inserts skip columns with no new value, deletes
                                                ' skip columns with no old value, and updates skip
                                                ' columns whose old and new text are equal.
                                                If actionComit = ChangeAction.I AndAlso IsDBNull(value_new) Then
                                                    Continue For
                                                ElseIf actionComit = ChangeAction.D AndAlso IsDBNull(value_old) Then
                                                    Continue For
                                                ElseIf actionComit = ChangeAction.U Then
                                                    If (If(IsDBNull(value_old), DBNULL_Str, value_old) <> If(IsDBNull(value_new), DBNULL_Str, value_new)) Then
                                                    Else
                                                        Continue For
                                                    End If
                                                End If

                                                Dim drtab As DataRow = dt.NewRow
                                                drtab("Type") = actionComit.ToString()
                                                drtab("TableName") = drswd("TableName")
                                                ' Key names and key values are joined the same way
                                                ' with "||", so PrimaryKeyField and PrimaryKeyValue
                                                ' line up position by position.
                                                drtab("PrimaryKeyField") = GetPrimaryKeyFieldCombined(drswd)
                                                drtab("PrimaryKeyValue") = pk_Value
                                                drtab("FieldName") = "[" & property_Name & "]"
                                                drtab("OldValue") = value_old
                                                drtab("NewValue") = value_new
                                                drtab("UpdateDate") = drswd("UpdateDate")
                                                drtab("UserName") = drswd("UserName")
                                                dt.Rows.Add(drtab)

                                            End If

                                        Next
                                    End If

                                Next
                            End If

                            ' Checked only after a whole queued row, so a batch can pass 1000
                            ' output rows by one row's worth. Unprocessed queued rows have
                            ' AuditIDs above endAuditID and are taken by the next pass.
                            If dt.Rows.Count > 1000 Then
                                Exit For
                            End If
                        Next

                        dt.AcceptChanges()

                        ' The copy finishes before the delete runs, so an exception in
                        ' WriteToServer skips the delete and leaves the queue rows in place.
                        Using objbulk As New SqlClient.SqlBulkCopy(ds.Connection, SqlBulkCopyOptions.TableLock, Nothing)
                        objbulk.DestinationTableName = dt.TableName
                        objbulk.BulkCopyTimeout = 120
                        objbulk.BatchSize = 1000
                        For Each drschema As DataColumn In dt.Columns
                            objbulk.ColumnMappings.Add(drschema.ColumnName, drschema.ColumnName)
                        Next
                        objbulk.WriteToServer(dt)
                        End Using

                        ' Removes exactly the AuditID range handled in this batch; both bounds are
                        ' integers concatenated into the statement.
                        ds.ExcecuteNonQuery("DELETE From T_FM_CHANGETRACKING_DEFERRED WHERE AuditID >= " & beginAuditID & " AND AuditID <= " & endAuditID)

                        dt.Clear()
                        dt.Dispose()
                        dt = Nothing
                        dtswd.Dispose()
                    End If

                Catch objException As Exception
                    ' Logs the last AuditID reached; inside a workflow it also raises an error
                    ' event with the workflow's sender and area, and the loop then continues.
                    Me.Log.Error("Fehler beim Übernehmen der Changetracking Einträge, AuditID: " & endAuditID, objException)
                    If Not wf Is Nothing Then
                        Runtime.ClientInterface.PMClient.CreateErrorEvent(ds, objException, wf.EventSenderId, wf.Bereich, wf.SubBereich)
                    End If
                End Try

                count = ds.GetValue("select count(*) from T_FM_CHANGETRACKING_DEFERRED")

            End While
        End If

        Return System.Workflow.ComponentModel.ActivityExecutionStatus.Closed

    End Function
    ''' <summary>
    ''' Returns the text of the named child, or DBNull when the element is Nothing or lacks that
    ''' child; Execute treats DBNull as no value in its filters and comparisons.
    ''' </summary>
    Private Function GetXMLValue(Element As XElement, Name As XName) As Object
        If Element IsNot Nothing AndAlso Element.Element(Name) IsNot Nothing Then
            Return Element.Element(Name).Value
        Else
            Return DBNull.Value
        End If
    End Function
    ''' <summary>
    ''' Joins the values of key columns 1 to 6 with "||" in key order, e.g. key columns ObjID and
    ''' Pos holding 12 and 3 give "12||3".
    ''' </summary>
    Private Function GetPrimaryKeyFromXElem(xelem As XElement, drSchema As DataRow) As String
        Dim value = GetXMLValue(xelem, XName.Get(CStr(drSchema("PrimaryKeyField"))))

        For i As Integer = 2 To 6
            If Not IsDBNull(drSchema("PrimaryKeyField" & i.ToString())) Then
                value &= "||" & GetXMLValue(xelem, XName.Get(CStr(drSchema("PrimaryKeyField" & i.ToString()))))
            End If
        Next

        Return value
    End Function
    ''' <summary>
    ''' Joins the key column names the same way, e.g. "ObjID||Pos", matching the value layout from
    ''' GetPrimaryKeyFromXElem.
    ''' </summary>
    Private Function GetPrimaryKeyFieldCombined(drSchema As DataRow) As String
        Dim value = drSchema("PrimaryKeyField")

        For i As Integer = 2 To 6
            If Not IsDBNull(drSchema("PrimaryKeyField" & i.ToString())) Then
                value &= "||" & drSchema("PrimaryKeyField" & i.ToString())
            End If
        Next

        Return value
    End Function
End Class
