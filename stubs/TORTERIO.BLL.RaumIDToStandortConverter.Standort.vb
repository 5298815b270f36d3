' Stand-in for the host platform's TORTERIO.BLL.RaumIDToStandortConverter: a room ID as location text,
' from rows of T_FMS_RAUM (RaumID, LiegID, Objekt, Raum) of the data source it is given.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    ''' <summary>Turns a room ID into its location text: property, building and room on separate lines.</summary>
    Partial Public Class RaumIDToStandortConverter
        Public Property Ds As TORTERIODataSource

        ''' <summary>Lines "LiegID name", building, room from T_FMS_RAUM (RaumID, LiegID, Objekt, Raum); the ID when unknown.</summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Dim id As String = System.Convert.ToString(value)
            If Ds Is Nothing Then Return id
            Dim row As DataRow = Ds.GetFirstRow("SELECT * FROM T_FMS_RAUM WHERE RaumID=@id", Ds.GetNewParameter("@id", id))
            If row Is Nothing Then Return id
            Dim lines As New List(Of String)
            If row.Table.Columns.Contains("LiegID") Then lines.Add(FMCommon.TranslateRKVID(Ds, System.Convert.ToString(row("LiegID"))))
            For Each c As String In {"Objekt", "Raum"}
                If row.Table.Columns.Contains(c) Then lines.Add(System.Convert.ToString(row(c)))
            Next
            Return String.Join(vbCrLf, lines.Where(Function(l) l <> ""))
        End Function
    End Class

End Namespace
