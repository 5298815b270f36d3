' Stand-in for the host platform's value converter TORTERIO.BLL.RaumConverter: a room key (RKV_ID) to
' its label from QRR_RAUM (RKV_ID, TUERSNR, RAUMBUCHNUMMER) of the data source in Ds: the door number,
' else the room book number, else the key; "" for an unknown room.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class RaumConverter
        Public Property Ds As TORTERIODataSource

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return RoomLabel(Ds, System.Convert.ToString(value))
        End Function

        Friend Shared Function RoomLabel(ds As TORTERIODataSource, rkvId As String) As String
            Dim t As DataTable = ds.RunQuery("SELECT RKV_ID, TUERSNR, RAUMBUCHNUMMER FROM QRR_RAUM WHERE RKV_ID=@rkvid", ds.GetNewParameter("@rkvid", If(rkvId, "")))
            If Not t.Columns.Contains("RKV_ID") Then Return ""
            Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) String.Equals(System.Convert.ToString(x("RKV_ID")), rkvId, StringComparison.OrdinalIgnoreCase))
            If r Is Nothing Then Return ""
            For Each c In {"TUERSNR", "RAUMBUCHNUMMER"}
                If t.Columns.Contains(c) AndAlso System.Convert.ToString(r(c)) <> "" Then Return System.Convert.ToString(r(c))
            Next
            Return rkvId
        End Function
    End Class
End Namespace
