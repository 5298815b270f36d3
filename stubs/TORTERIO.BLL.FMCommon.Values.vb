' Stand-in for more members of the host platform's TORTERIO.BLL.FMCommon: IsSomething (a value that
' is neither Nothing, DBNull nor empty text) and UpdateMailSend (releases a queued mail of
' T_PM_EMAIL for sending, as parameterised SQL).
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        Public Shared Function IsSomething(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is DBNull AndAlso Convert.ToString(value) <> ""
        End Function

        Public Shared Sub UpdateMailSend(ds As TORTERIODataSource, mailId As Integer, send As Boolean)
            ds.ExcecuteNonQuery("UPDATE T_PM_EMAIL SET AutoSend = @send WHERE ID = @id", ds.GetNewParameter("@send", send), ds.GetNewParameter("@id", mailId))
        End Sub
    End Class

End Namespace
