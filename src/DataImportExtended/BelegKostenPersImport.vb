' Turns each row of an import table into a BelegKostenPers and loads the distinct version id, pnr
' and dvernr combinations already stored in T_FM_BELEGKOSTEN_PERS for versions whose Bestand is
' not zero.
Imports RKVView_BLL.WebApiBase
Imports TORTERIO.XMLStructure

Namespace DataImportExtended

Public Module BelegKostenPersImport


    Public Sub ImportBelegKostenPers(ds As TORTERIODataSource, dtimp As DataTable, sender As DataImport)


        Dim x = (From row As DataRow In dtimp
                 Select New BelegKostenPers(row)).ToList

        dim dt = ds.RunQuery("select distinct vers_id, pnr, dvernr from T_FM_BELEGKOSTEN_PERS bk inner join fm_version vers on vers.id = bk.vers_id and vers.bestand <> 0")


    End Sub

    ''' <summary>
    ''' Instances compare by version, PNR and DVERNR together.
    ''' </summary>
    Private Class BelegKostenPers

        Property PNR As String
        Property Version As Integer
        Property DVERNR As Integer
        Property Assigns As List(Of KostenAssign)

        Class KostenAssign
            Property KostenID As String
            Property Percent As Double

        End Class

        Sub New(dr As DataRow)
            ' Version and DVERNR are Integer, but the row values are turned into strings first, so
            ' the implicit conversion throws for non-numeric text.
            Version = dr("vers_id").ToString
            PNR = dr("pnr").ToString
            DVERNR = dr("DVERNR").ToString
        End Sub

        ''' <summary>
        ''' The concatenation can collide: PNR "12" with DVERNR 3 and PNR "1" with DVERNR 23 both
        ''' give "123" plus the version, but Equals still tells them apart.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return String.Concat(PNR, DVERNR, Version).GetHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Comparing with an object of another type raises an exception instead of returning
            ' False.
            If Not obj.GetType Is GetType(BelegKostenPers) Then Throw New NotImplementedException
            Dim tobj = CType(obj, BelegKostenPers)
            Return tobj.Version = Version AndAlso tobj.DVERNR = DVERNR AndAlso tobj.PNR = PNR
        End Function

    End Class

End Module
End Namespace
