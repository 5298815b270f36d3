' Stand-in for the host platform's value converter TORTERIO.BLL.FirmaConverter: an order (its Firma
' column) or a contractor id to the contractor's name, from T_FIRMENVERWALTUNG (AUTOID, FIRMA) of the
' data source in Ds; "" when unknown.
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Partial Public Class FirmaConverter
        Public Property Ds As TORTERIODataSource

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Dim id As String = System.Convert.ToString(If(TypeOf value Is DataRowView, DirectCast(value, DataRowView)("Firma"), value))
            Dim t As DataTable = Ds.RunQuery("SELECT AUTOID, FIRMA FROM T_FIRMENVERWALTUNG WHERE AUTOID=@autoid", Ds.GetNewParameter("@autoid", id))
            If Not t.Columns.Contains("AUTOID") OrElse Not t.Columns.Contains("FIRMA") Then Return ""
            Dim r As DataRow = t.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) System.Convert.ToString(x("AUTOID")) = id)
            Return If(r Is Nothing, "", System.Convert.ToString(r("FIRMA")))
        End Function
    End Class
End Namespace
