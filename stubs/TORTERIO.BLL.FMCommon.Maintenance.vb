' Stand-in for members of the host platform's TORTERIO.BLL.FMCommon used by maintenance, report and
' event jobs: lookup values rows of LOOKUP_VALUES (CATEGORY, [KEY],
' ID, VALUE_STR), persons to check for rights events rows of PERSONEN_EVENTS (PNR, oldDSTNRZK,
' newDSTNRZK, ABWVON, ABWBIS, AUSDAT, PENSDT), queued mails rows of T_PM_EMAIL, all of the data source
' handed in.
Imports System.Text.RegularExpressions
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMCommon

        ''' <summary>The persons whose absence, exit, retirement or department is to be checked.</summary>
        Public Shared Function GetPersonsForEvents(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT PNR, oldDSTNRZK, newDSTNRZK, ABWVON, ABWBIS, AUSDAT, PENSDT FROM PERSONEN_EVENTS")
        End Function

        ''' <summary>The lookup values of a category and key, with the columns asked for ("ID,
        ''' VALUE_STR as WERT": aliases become columns of their own).</summary>
        Public Shared Function SelectLookupValues(ds As TORTERIODataSource, category As String, key As String, columns As String) As DataTable
            Dim t As DataTable = ds.RunQuery("SELECT " & columns & " FROM LOOKUP_VALUES WHERE CATEGORY=@cat AND [KEY]=@key", ds.GetNewParameter("@cat", category), ds.GetNewParameter("@key", key))
            For Each m As Match In Regex.Matches(columns, "(\w+)\s+as\s+(\w+)", RegexOptions.IgnoreCase)
                If t.Columns.Contains(m.Groups(1).Value) AndAlso Not t.Columns.Contains(m.Groups(2).Value) Then
                    t.Columns.Add(m.Groups(2).Value, t.Columns(m.Groups(1).Value).DataType, "[" & m.Groups(1).Value & "]")
                End If
            Next
            Return t
        End Function

        ''' <summary>Releases the queued mail for sending (autoSend) or keeps it for review.</summary>
        Public Shared Sub UpdateMailSend(ds As TORTERIODataSource, mailId As Integer, autoSend As Boolean)
            ds.ExcecuteNonQuery("UPDATE T_PM_EMAIL SET AutoSend=@autosend WHERE ID=@id",
                                ds.GetNewParameter("@autosend", autoSend), ds.GetNewParameter("@id", mailId))
        End Sub
    End Class

End Namespace
