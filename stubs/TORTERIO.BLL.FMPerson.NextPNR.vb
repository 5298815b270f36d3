' Stand-in for TORTERIO.BLL.FMPerson.GetNextPNR of the host platform: the next free personnel
' number, one above the highest numeric PNR of T_FMS_PERSON of the data source handed in, padded
' with zeros to the given length.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Partial Public Class FMPerson

        Public Shared Function GetNextPNR(ds As TORTERIODataSource, length As Integer) As String
            Dim t As DataTable = ds.RunQuery("SELECT PNR FROM T_FMS_PERSON")
            Dim max As Long = 0
            If t.Columns.Contains("PNR") Then
                For Each r As DataRow In t.Rows
                    Dim n As Long
                    If Long.TryParse(Convert.ToString(r("PNR")), n) AndAlso n > max Then max = n
                Next
            End If
            Return (max + 1).ToString().PadLeft(length, "0"c)
        End Function
    End Class

End Namespace
