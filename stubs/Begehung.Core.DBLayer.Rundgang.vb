' Stand-in for the inspection-round (Begehung) data layer Begehung.Core.DBLayer: rounds are rows of
' BGH.RG_RUNDGANG (RG_GUID, BESCHREIBUNG, LIEGID, OBJID, ...), their measures rows of
' BGH.RG_ABSCHN_MASSNAHMEN (ID, RG_GUID, RG_EL_HIST_ID, mn1, ...), read from the data source handed in.
Imports TORTERIO.XMLStructure

Namespace Begehung.Core

    Partial Public Class DBLayer

        ''' <summary>The round with this GUID (one row, or none).</summary>
        Public Shared Function SelectRundgang(ds As TORTERIODataSource, rgGuid As Guid) As DataTable
            Return ds.RunQuery("SELECT * FROM BGH.RG_RUNDGANG WHERE RG_GUID=@guid", ds.GetNewParameter("@guid", rgGuid))
        End Function

        ''' <summary>The measures recorded in the round.</summary>
        Public Shared Function SelectMassnahmenForRundgang(ds As TORTERIODataSource, rgGuid As Guid) As DataTable
            Return ds.RunQuery("SELECT * FROM BGH.RG_ABSCHN_MASSNAHMEN WHERE RG_GUID=@guid", ds.GetNewParameter("@guid", rgGuid))
        End Function

        ''' <summary>Column field of the round's element data (its row in BGH.RG_RUNDGANG); the type's
        ''' default when the round or the column is missing or empty.</summary>
        Public Shared Function SelectElementDaten(Of T)(ds As TORTERIODataSource, rgGuid As Guid, field As String) As T
            Dim row As DataRow = SelectRundgang(ds, rgGuid).Rows.Cast(Of DataRow)().FirstOrDefault()
            If row Is Nothing OrElse Not row.Table.Columns.Contains(field) OrElse IsDBNull(row(field)) Then Return Nothing
            Return CType(Convert.ChangeType(row(field), GetType(T)), T)
        End Function
    End Class

End Namespace
