' Stand-in for the host platform's DOX.Module.Fuhrpark.DBLayer (fleet module): the odometer readings
' of a vehicle are rows of FPM_KMSTAND (HID, DATUM as X14 date, KMSTAND) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Module.Fuhrpark

    Partial Public Class DBLayer

        ''' <summary>The latest odometer reading of the vehicle, or Nothing.</summary>
        Public Shared Function SelectKMStand(ds As TORTERIODataSource, hid As String) As Object
            Dim r As DataRow = ds.GetFirstRow("SELECT TOP 1 HID, DATUM, KMSTAND FROM TORTERIO_DOX.FPM_KMSTAND WHERE HID=@hid ORDER BY DATUM DESC", ds.GetNewParameter("@hid", hid))
            Return If(r Is Nothing, Nothing, r("KMSTAND"))
        End Function
    End Class

End Namespace
