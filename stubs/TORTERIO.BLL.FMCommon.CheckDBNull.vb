' Stand-in for TORTERIO.BLL.FMCommon.CheckDBNull of the host platform: the value, or the given
' default where the value is Nothing or DBNull, done for real.
Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        Public Shared Function CheckDBNull(Of T)(value As Object, defaultValue As T) As T
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return CType(Convert.ChangeType(value, GetType(T)), T)
        End Function
    End Class

End Namespace
