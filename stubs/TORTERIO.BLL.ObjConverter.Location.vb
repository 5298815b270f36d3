' Stand-in for the host platform's value converter TORTERIO.BLL.ObjConverter: a building key to its
' name, through FMObjektLayer and the data source in Ds.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class ObjConverter
        Public Property Ds As TORTERIODataSource

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Return FMObjektLayer.GetObjektDaten(Ds, System.Convert.ToString(value), False)
        End Function
    End Class
End Namespace
