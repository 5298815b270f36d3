' Stand-in for the host platform's TORTERIO.BLL.API.APIHelperFunctions: marks rows of an API staging
' table (keyed by API_UID) processed, or stores the import error of a row (the exception's Source
' names the row), as parameterised SQL through the data source.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.API

    Partial Public Class APIHelperFunctions

        Public Shared Sub SetProcessed(ds As TORTERIODataSource, tableName As String, apiUid As Object)
            ds.ExcecuteNonQuery("UPDATE " & tableName & " SET API_PROCESSED = GETDATE() WHERE API_UID = @uid", ds.GetNewParameter("@uid", apiUid))
        End Sub

        Public Shared Sub SetAPIErrors(ds As TORTERIODataSource, tableName As String, errors As IEnumerable(Of Exception))
            For Each ex In errors
                Dim text As String = ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
                ds.ExcecuteNonQuery("UPDATE " & tableName & " SET API_ERROR = @error WHERE API_UID = @uid",
                                    ds.GetNewParameter("@error", text), ds.GetNewParameter("@uid", ex.Source))
            Next
        End Sub
    End Class

End Namespace
