' Stand-in for value helpers of the host platform's TORTERIO.BLL.FMCommon: emptiness tests and
' database nulls done for real; ExistsDbObject asks sys.objects (table "objects": name) of the data
' source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>False for Nothing, DBNull, blank text, zero numbers and Date.MinValue.</summary>
        Public Shared Function IsSomething(value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            If TypeOf value Is String Then Return CStr(value).Trim() <> ""
            If TypeOf value Is Date Then Return CDate(value) <> Date.MinValue
            If IsNumeric(value) AndAlso Not TypeOf value Is Boolean Then Return CDbl(value) <> 0
            Return True
        End Function

        ''' <summary>DBNull for Nothing, DBNull or blank text; the value otherwise.</summary>
        Public Shared Function CorrektIntegerNullToDBNull(value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) OrElse Convert.ToString(value).Trim() = "" Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>True when the database knows an object (table, view, procedure) of this name;
        ''' schema and brackets are ignored.</summary>
        Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
            Dim bare As Func(Of String, String) = Function(n) Convert.ToString(n).Split("."c).Last().Trim("["c, "]"c, " "c)
            Dim t As DataTable = ds.RunQuery("SELECT name FROM sys.objects WHERE object_id = OBJECT_ID(@name)", ds.GetNewParameter("@name", If(name, "")))
            Return t.Columns.Contains("name") AndAlso t.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(bare(r("name")), bare(name), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
