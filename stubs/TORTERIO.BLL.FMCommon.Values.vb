' Stand-in for the host platform's TORTERIO.BLL.FMCommon value helpers: the highest value of a
' numeric column of a table (0 for none; the stand-ins add 1 for a new row's id), the
' null test for database values, and (not a platform member) how the stand-ins read a flag value.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FMCommon
        Public Shared Function GetMaxAutoIDFromTable(ds As TORTERIODataSource, table As String, column As String) As Integer
            Return CInt(Val(Convert.ToString(ds.GetValue(String.Format("SELECT MAX({0}) AS {0} FROM {1}", column, table)))))
        End Function

        Public Shared Function IsDBNullOrNothing(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value)
        End Function

        ''' <summary>A flag (bit) value: True for True, "true" (any case) or a number other than 0;
        ''' False for NULL, "", "false" and 0.</summary>
        Friend Shared Function IsTrue(value As Object) As Boolean
            Dim v As String = Convert.ToString(value).Trim()
            Return String.Equals(v, "true", StringComparison.OrdinalIgnoreCase) OrElse Val(v) <> 0
        End Function
    End Class
End Namespace
