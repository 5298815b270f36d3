' Stand-in for the host platform's value converter TORTERIO.BLL.LiegConverter: a property key
' (Liegenschaft) to its name, through FMLiegenschaftsLayer and the data source in Ds.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class LiegConverter
        Public Property Ds As TORTERIODataSource

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return FMLiegenschaftsLayer.GetLiegDaten(Ds, System.Convert.ToString(value), False, False)
        End Function
    End Class
End Namespace
