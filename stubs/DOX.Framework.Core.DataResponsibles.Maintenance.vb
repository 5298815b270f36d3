' Stand-in for the host platform's DOX.Framework.Core.DataResponsibles: responsible persons of an
' element are rows of PIDX_RESPONSIBLES (HID, RES_TYPE, PNR), surrogates rows of RES_SURROGATES
' (RES_PNR, RES_TYPE, APPSPACE_ID, RES_STV_PNR) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class DataResponsibles

        ''' <summary>The responsibles (column PNR) of this type for the element.</summary>
        Public Shared Function SelectElementResponsiblesTable(ds As TORTERIODataSource, hid As String, responsibleType As Integer) As DataTable
            Return ds.RunQuery("SELECT HID, RES_TYPE, PNR FROM TORTERIO_DOX.PIDX_RESPONSIBLES WHERE HID=@hid AND RES_TYPE=@type",
                               ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@type", responsibleType))
        End Function

        ''' <summary>The surrogates (column RES_STV_PNR) of the person for this type (0 = any type) in
        ''' the app space.</summary>
        Public Shared Function SelectResponsibleSurrogate(ds As TORTERIODataSource, pnr As String, responsibleType As Integer, appSpaceId As Integer) As DataTable
            Return ds.RunQuery("SELECT RES_PNR, RES_TYPE, APPSPACE_ID, RES_STV_PNR FROM TORTERIO_DOX.RES_SURROGATES WHERE RES_PNR=@pnr AND (@type=0 OR RES_TYPE=@type) AND APPSPACE_ID=@appspace",
                               ds.GetNewParameter("@pnr", pnr), ds.GetNewParameter("@type", responsibleType), ds.GetNewParameter("@appspace", appSpaceId))
        End Function
    End Class

End Namespace
