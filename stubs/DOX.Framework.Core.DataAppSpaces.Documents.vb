' Stand-in for the host platform's DOX.Framework.Core.DataAppSpaces and ApplicationSpace: app spaces
' are rows of APPSPACES (UID, NAME, DocumentRootFolder) of the data source handed in.
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class ApplicationSpace
        Public Property UID As Guid
        Public Property Name As String
        Public Property DocumentRootFolder As String
    End Class

    Partial Public Class DataAppSpaces

        ''' <summary>The app space with this UID (Nothing when there is none).</summary>
        Public Shared Function SelectAppSpace(ds As TORTERIODataSource, uid As Guid) As ApplicationSpace
            Dim r As DataRow = ds.GetFirstRow("SELECT UID, NAME, DocumentRootFolder FROM TORTERIO_DOX.APPSPACES WHERE UID=@uid", ds.GetNewParameter("@uid", uid))
            If r Is Nothing Then Return Nothing
            Return New ApplicationSpace With {.UID = uid, .Name = If(r.Table.Columns.Contains("NAME"), r("NAME").ToString(), ""),
                                              .DocumentRootFolder = r("DocumentRootFolder").ToString()}
        End Function
    End Class

End Namespace
