' Logs how many rows an import step received and tells the caller whether there is anything to
' import.
Namespace DataImportExtended
Public Module ProcedureHelpers

    Public Function CheckImportCount(FunctionName As String, dtImport As DataTable, sender As DataImport) As Boolean
        ' An empty table is logged and reported as False so the caller can skip the step.
        If dtImport.Rows.Count = 0 Then
            sender.LogInfo("Keine Importdaten vorhanden - " & FunctionName)
            Return False
        End If
        sender.LogInfo(FunctionName & ": Anzahl Importzeilen: " & dtImport.Rows.Count)
        Return True

    End Function
End Module
End Namespace
