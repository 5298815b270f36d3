' Stand-in for the host platform's value converter TORTERIO.BLL.RaumIDToStandortConverter: a location
' key (property, building or room) to its location text, one line each for the property (first 6
' characters), the building (first 10) and the room (longer keys), read through the data source in Ds.
' Without a data source the key itself is the text.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class RaumIDToStandortConverter
        Public Property Ds As TORTERIODataSource

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Dim key As String = System.Convert.ToString(value)
            If Ds Is Nothing OrElse key.Length < 6 Then Return key
            Dim text As String = FMLiegenschaftsLayer.GetLiegDaten(Ds, key.Substring(0, 6), False, False) & vbCrLf
            If key.Length >= 10 Then text &= FMObjektLayer.GetObjektDaten(Ds, key.Substring(0, 10), False) & vbCrLf
            If key.Length > 14 Then text &= RaumConverter.RoomLabel(Ds, key) & vbCrLf
            Return text
        End Function
    End Class
End Namespace
