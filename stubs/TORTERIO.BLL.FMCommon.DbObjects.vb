' Stand-in for the host platform's TORTERIO.BLL.FMCommon.ExistsDbObject: asks the data source for
' the database object (sys.objects: rows name, type) and compares names, schema and brackets
' dropped, ignoring case.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>True when a table, view or procedure of this name exists in the database.</summary>
        Public Shared Function ExistsDbObject(ds As TORTERIODataSource, name As String) As Boolean
            Dim t As DataTable = ds.RunQuery("SELECT name, type FROM sys.objects WHERE object_id = OBJECT_ID(@name)", ds.GetNewParameter("@name", If(name, "")))
            If Not t.Columns.Contains("name") Then Return False
            Dim wanted As String = DbObjectName(name)
            Return t.Rows.Cast(Of DataRow)().Any(Function(r) String.Equals(DbObjectName(Convert.ToString(r("name"))), wanted, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function DbObjectName(name As String) As String
            Dim parts As String() = If(name, "").Split("."c)
            Return parts(parts.Length - 1).Trim().TrimStart("["c).TrimEnd("]"c)
        End Function
    End Class

End Namespace
