' Returns the id of the active version (Bestand not zero) for an RKV_ID and BER_ID pair, inserting
' a "Version 1" row first when none exists. The inserted row takes the import date as creation and
' change date, with user id 0.
Imports TORTERIO.XMLStructure

Namespace DataImportExtended
Public Module Version
    Public Function SelectOrInsertVersion(ds As TORTERIODataSource, berId As Integer, rkvId As String, importDate As DateTime) As Integer
        ' First of all: Do we have to create a new version
        Dim vId = ds.GetValue("select * from T_FM_VERSION where RKV_ID = @rkvid and BER_ID = @berid and bestand <> 0", ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@berid", berId))
        ' Nothing or DBNull means no active row matched, which triggers the insert.
        If IsDBNull(vId) OrElse vId Is Nothing Then
            Dim m As New TORTERIO.BLL.InsertUpateManager(ds, "T_FM_VERSION")
            m.AddDataParameter("Version", 1)
            m.AddDataParameter("NAME", "Version 1")
            m.AddDataParameter("Beschreibung", "Automatisch generierte Version des Datenimports")
            m.AddDataParameter("BER_ID", berId)
            m.AddDataParameter("RKV_ID", rkvId)
            m.AddDataParameter("RKV_Len", rkvId.Length)
            ' Bestand 1 makes the new row pass the active-version filter, so the same lookup
            ' repeated after the insert finds it.
            m.AddDataParameter("Bestand", 1)
            m.AddDataParameter("CRUID", 0)
            m.AddDataParameter("CRDAT", importDate)
            m.AddDataParameter("CHUID", 0)
            m.AddDataParameter("CHDAT", importDate)
            m.PerformInsert()
            vId = ds.GetValue("select * from T_FM_VERSION where RKV_ID = @rkvid and BER_ID = @berid and bestand <> 0", ds.GetNewParameter("@rkvid", rkvId), ds.GetNewParameter("@berid", berId))
        End If

        ' The looked-up object is converted implicitly to the Integer return type.
        Return vId
    End Function
End Module
End Namespace
