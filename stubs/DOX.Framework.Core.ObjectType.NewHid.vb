' Stand-in for the host platform's DOX.Framework.Core.ObjectType: an element type (row of
' TORTERIO_DOX.OBJECTTYPES: UID, TABLENAME, NEWHID) and how it numbers new elements, from the PIDX
' rows of the data source handed in.
Imports System.Globalization
Imports TORTERIO.XMLStructure
Namespace DOX.Framework.Core

    Partial Public Class ObjectType
        Public Property UID As Guid
        Public Property TableName As String
        ''' <summary>How a new HID is made: "SQL: ..." giving the highest number in use below @parenthid at @intend.</summary>
        Public Property NewHid As String
        Private Const DefaultSql As String = "SELECT HID, INTEND, STATE FROM TORTERIO_DOX.PIDX WHERE HID LIKE @parenthid + '%' AND INTEND = @intend AND STATE <> 99"

        ''' <summary>A new HID below parentHid: one above the highest number in use at that level
        ''' (elements of state 99 left out), as wide as that number; "00001" when none.</summary>
        Public Function GetNewHid(ds As TORTERIODataSource, parentHid As String) As String
            Dim intend As Integer = HID.GetIntend(parentHid) + 1
            Dim sql As String = If(NewHid IsNot Nothing AndAlso NewHid.StartsWith("SQL:", StringComparison.OrdinalIgnoreCase), NewHid.Substring(4).Trim(), DefaultSql)
            Dim t As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@parenthid", parentHid), ds.GetNewParameter("@intend", intend))
            ' The data source can't run the platform's SQL functions (gethidpart): the numbers come from the PIDX rows.
            If Not t.Columns.Contains("HID") Then t = ds.RunQuery(DefaultSql, ds.GetNewParameter("@parenthid", parentHid), ds.GetNewParameter("@intend", intend))
            Dim max As String = "00000"
            If t.Columns.Contains("HID") Then
                For Each r As DataRow In t.Rows
                    Dim h As String = Convert.ToString(r("HID"))
                    If Not h.StartsWith(parentHid, StringComparison.OrdinalIgnoreCase) OrElse HID.GetIntend(h) <> intend Then Continue For
                    If t.Columns.Contains("STATE") AndAlso Convert.ToString(r("STATE")) = "99" Then Continue For
                    Dim part As String = HID.GetHIDPart(h, intend)
                    If Val(part) > Val(max) Then max = part
                Next
            End If
            Dim nextNr As String = (CLng(Val(max)) + 1).ToString(CultureInfo.InvariantCulture).PadLeft(max.Length, "0"c)
            Return parentHid & "-" & nextNr
        End Function
    End Class

End Namespace
