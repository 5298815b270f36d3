' Stand-in for DataResponsibles.SelectElementResponsiblesTable of the host platform (DOX.Framework.Core)
' when the element key and type come as row or text values (see DataResponsibles.Maintenance.vb): a missing key
' (Nothing or DBNull) has no responsibles.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataResponsibles
        Public Shared Function SelectElementResponsiblesTable(ds As TORTERIODataSource, hid As Object, responsibleType As Object) As DataTable
            If hid Is Nothing OrElse IsDBNull(hid) Then
                Dim none As New DataTable("PIDX_RESPONSIBLES")
                none.Columns.Add("PNR")
                Return none
            End If
            Return SelectElementResponsiblesTable(ds, CStr(hid), CInt(responsibleType))
        End Function
    End Class

End Namespace
