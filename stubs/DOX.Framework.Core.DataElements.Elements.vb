' Stand-in for the element members (DataElements) of the host platform's document/infrastructure framework
' (DOX.Framework.Core): elements are rows of TORTERIO_DOX.PIDX (UID, HID, TYPE_UID, TEXT, INTEND,
' STATE, TABLENAME), their data rows of the type's table (UID, ...), object types rows of
' TORTERIO_DOX.OBJECTTYPES (UID, TABLENAME, NEWHID) and assignments rows of TORTERIO_DOX.PIDX_ASSIGNS
' (XID, ID1, ID2), read from the data source handed in; changes are parameterised SQL through it.
Imports System.Data.Common
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataElements

        Public Enum Side
            Side1
            Side2
        End Enum

        ''' <summary>The PIDX entry of element hid, or Nothing.</summary>
        Public Shared Function SelectElement(ds As TORTERIODataSource, hid As String, filter As String) As PIDXEntry
            Dim row As DataRow = ds.GetFirstRow("SELECT * FROM TORTERIO_DOX.PIDX WHERE HID = @hid", ds.GetNewParameter("@hid", hid))
            If row Is Nothing Then Return Nothing
            Dim col = Function(name As String) If(row.Table.Columns.Contains(name), Convert.ToString(row(name)), "")
            Return New PIDXEntry With {.UID = New Guid(col("UID")), .HID = New HID(col("HID")), .TypeUID = If(col("TYPE_UID") = "", Guid.Empty, New Guid(col("TYPE_UID"))),
                                       .Text = col("TEXT"), .TableName = col("TABLENAME")}
        End Function

        ''' <summary>The element's data row (its type's table, by UID), or Nothing.</summary>
        Public Shared Function SelectFullElement(ds As TORTERIODataSource, entry As PIDXEntry) As DataRow
            Dim table As String = entry.TableName
            If String.IsNullOrEmpty(table) Then table = DataTypes.SelectObjectType(ds, New InfrastructureContainer(), entry.TypeUID).TableName
            Dim t As DataTable = ds.RunQuery("SELECT * FROM " & table & " WHERE UID = @uid", ds.GetNewParameter("@uid", entry.UID))
            t.TableName = table
            t.AcceptChanges() ' the row as loaded, so that UpdateDataElements writes only what changes
            Return t.Rows.Cast(Of DataRow)().FirstOrDefault()
        End Function

        ''' <summary>Creates element hid (PIDX entry and data row of tableName); returns its new UID.</summary>
        Public Shared Function InsertElement(ds As TORTERIODataSource, hid As HID, typeUid As Guid, text As String, tableName As String, userId As Integer) As Guid
            Dim uid As Guid = Guid.NewGuid()
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.PIDX (UID, HID, TYPE_UID, TEXT, INTEND, STATE, TABLENAME, CRUID, CRDAT) VALUES (@uid, @hid, @typeuid, @text, @intend, @state, @table, @cruid, @crdat)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid.ToString()), ds.GetNewParameter("@typeuid", typeUid),
                                ds.GetNewParameter("@text", If(text, "")), ds.GetNewParameter("@intend", HID.GetIntend(hid)), ds.GetNewParameter("@state", CInt(PIDXEntryState.Active)),
                                ds.GetNewParameter("@table", If(tableName, "")), ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdat", DateTime.Now))
            ds.ExcecuteNonQuery("INSERT INTO " & tableName & " (UID) VALUES (@uid)", ds.GetNewParameter("@uid", uid))
            Return uid
        End Function

        ''' <summary>Writes the changed columns of every modified row of the element table (by UID)
        ''' and inserts its added rows; returns the number of rows written.</summary>
        Public Shared Function UpdateDataElements(ds As TORTERIODataSource, container As InfrastructureContainer, table As DataTable, withHistory As Boolean, userId As Integer) As Integer
            Dim count As Integer = 0
            For Each r As DataRow In table.Rows
                If r.RowState <> DataRowState.Modified AndAlso r.RowState <> DataRowState.Added Then Continue For
                Dim cols As List(Of DataColumn) = table.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName <> "UID" AndAlso
                    (r.RowState = DataRowState.Added OrElse Not Equals(r(c, DataRowVersion.Original), r(c))) AndAlso Not IsDBNull(r(c))).ToList()
                Dim params As List(Of DbParameter) = cols.Select(Function(c) ds.GetNewParameter("@" & c.ColumnName, r(c))).ToList()
                params.Add(ds.GetNewParameter("@UID", r("UID")))
                params.Add(ds.GetNewParameter("@CHUID", userId))
                If r.RowState = DataRowState.Added Then
                    Dim names As List(Of String) = cols.Select(Function(c) c.ColumnName).Concat({"UID", "CHUID"}).ToList()
                    ds.ExcecuteNonQuery("INSERT INTO " & table.TableName & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n) "@" & n)) & ")", params.ToArray())
                Else
                    ds.ExcecuteNonQuery("UPDATE " & table.TableName & " SET " & String.Join(", ", cols.Select(Function(c) c.ColumnName & "=@" & c.ColumnName).Concat({"CHUID=@CHUID"})) & " WHERE UID=@UID", params.ToArray())
                End If
                count += 1
            Next
            Return count
        End Function

        ''' <summary>Assigns id2 to id1 with assignment type assignType.</summary>
        Public Shared Sub InsertAssign(userId As Integer, ds As TORTERIODataSource, assignType As Guid, id1 As String, id2 As String, validFrom As Object, validTo As Object)
            ds.ExcecuteNonQuery("INSERT INTO TORTERIO_DOX.PIDX_ASSIGNS (XID, ID1, ID2, CRUID, CRDAT) VALUES (@xid, @id1, @id2, @cruid, @crdat)",
                                ds.GetNewParameter("@xid", assignType), ds.GetNewParameter("@id1", id1), ds.GetNewParameter("@id2", id2),
                                ds.GetNewParameter("@cruid", userId), ds.GetNewParameter("@crdat", DateTime.Now))
        End Sub

        ''' <summary>Deletes the assignments of type assignType that have id on the given side.</summary>
        Public Shared Sub DeleteAssigns(ds As TORTERIODataSource, assignType As Guid, id As String, side As Side, userId As Integer)
            ds.ExcecuteNonQuery("DELETE FROM TORTERIO_DOX.PIDX_ASSIGNS WHERE XID=@xid AND " & If(side = DataElements.Side.Side1, "ID1", "ID2") & "=@id",
                                ds.GetNewParameter("@xid", assignType), ds.GetNewParameter("@id", id))
        End Sub
    End Class

End Namespace
