' Writes imported rows into ATV_POS_Template, choosing insert or update per row by matching a key
' against a snapshot of the existing keys. The key is TEMPLATE_POS_UID when that column exists,
' otherwise KATALOG_UID with POS_NR_GES. Without either, the import logs an error and stops before
' touching the table.
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL

Module PositionenImport
    Public Sub StartImportPositionen(ds As TORTERIODataSource, LogError As Action(Of String, Exception), dtimp As DataTable)
        Dim importer As New DataImport()

        Dim usePosID As Boolean
        If dtimp.Columns.Contains("TEMPLATE_POS_UID") Then
            usePosID = True
        ElseIf dtimp.Columns.Contains("POS_NR_GES") AndAlso dtimp.Columns.Contains("KATALOG_UID") Then
            usePosID = False
        Else
            LogError("Der Positionenimport hat keine brauchbare Primärschlüsselspalte (TEMPLATE_POS_UID oder POS_NR_GES + KATALOG_UID).", Nothing)
            Return
        End If

        ' Loaded once before the loop, so rows inserted by this loop are not seen. Two imported
        ' rows with the same key therefore both resolve to Insert.
        Dim dt As DataTable = ds.RunQuery($"SELECT TEMPLATE_POS_UID, KATALOG_UID, POS_NR_GES FROM ATV_POS_Template")

        For Each dr As DataRow In dtimp.Rows
            Dim mgr As New InsertUpateManager(ds, "ATV_POS_Template")
            ' The composite key values are lowercased before being placed in the filter text.
            Dim where As String = If(usePosID, $"TEMPLATE_POS_UID = '{dr("TEMPLATE_POS_UID").ToString}'",
                                               $"KATALOG_UID = '{dr("KATALOG_UID").ToString.ToLower}' and POS_NR_GES = '{dr("POS_NR_GES").ToString().ToLower}'")
            Dim mode As InsertUpateManager.Mode = If(dt.Select(where).Count > 0, InsertUpateManager.Mode.Update, InsertUpateManager.Mode.Insert)
            ' Key columns go through AddConditionalParameter with the chosen mode. When
            ' TEMPLATE_POS_UID is the key, KATALOG_UID and POS_NR_GES are written as plain data.
            For Each dc As DataColumn In dtimp.Columns
                If dc.ColumnName.ToUpper() = "TEMPLATE_POS_UID" Then
                    mgr.AddConditionalParameter(dc.ColumnName, dr(dc.ColumnName), mode)
                ElseIf {"KATALOG_UID", "POS_NR_GES"}.Contains(dc.ColumnName.ToUpper()) Then
                    If usePosID Then
                        mgr.AddDataParameter(dc.ColumnName, dr(dc.ColumnName))
                    Else
                        mgr.AddConditionalParameter(dc.ColumnName, dr(dc.ColumnName), mode)
                    End If
                Else
                    mgr.AddDataParameter(dc.ColumnName, dr(dc.ColumnName))
                End If
            Next
            mgr.PerformMode(mode, False, 0)
        Next
    End Sub
End Module
