' Stand-in for the host platform's DOX.Framework.Core.DataElements (infrastructure elements): the
' elements are rows of table PIDX (HID, STATE, RKVID), assignment types rows of PIDX_ASSIGN_TYPES (ID, NAME), all of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataElements

        Private Shared Function ElementRow(ds As TORTERIODataSource, hid As String) As DataRow
            Return ds.GetFirstRow("SELECT * FROM TORTERIO_DOX.PIDX WHERE HID=@hid", ds.GetNewParameter("@hid", hid))
        End Function

        ''' <summary>Sets the element's state, recorded under the user.</summary>
        Public Shared Sub UpdateElementState(ds As TORTERIODataSource, hid As String, state As PIDXEntryState, userId As Integer)
            ds.ExcecuteNonQuery("UPDATE TORTERIO_DOX.PIDX SET STATE=@state, CHUID=@chuid, CHDATE=@chdate WHERE HID=@hid",
                                ds.GetNewParameter("@state", CInt(state)), ds.GetNewParameter("@chuid", userId),
                                ds.GetNewParameter("@chdate", DateTime.Now), ds.GetNewParameter("@hid", hid))
        End Sub

        ''' <summary>The ID of the assignment type of this name, or Guid.Empty.</summary>
        Public Shared Function SelectAssignID(ds As TORTERIODataSource, name As String) As Guid
            Dim r As DataRow = ds.GetFirstRow("SELECT ID, NAME FROM TORTERIO_DOX.PIDX_ASSIGN_TYPES WHERE NAME=@name", ds.GetNewParameter("@name", name))
            Return If(r Is Nothing, Guid.Empty, New Guid(r("ID").ToString()))
        End Function

        ''' <summary>The RKV id (location) of the element; with recursive, of its nearest ancestor
        ''' that has one; defaultValue when none has.</summary>
        Public Shared Function SelectRKVIDByHID(ds As TORTERIODataSource, hid As HID, recursive As Boolean, defaultValue As String) As String
            Dim h As HID = hid
            While h IsNot Nothing
                Dim r As DataRow = ElementRow(ds, h.ToString())
                If r IsNot Nothing AndAlso r.Table.Columns.Contains("RKVID") AndAlso r("RKVID").ToString() <> "" Then Return r("RKVID").ToString()
                h = If(recursive, h.Parent, Nothing)
            End While
            Return defaultValue
        End Function
    End Class

End Namespace
