' Stand-in for the host platform's DOX.Framework.Core.DataTypes: object types are rows of
' TORTERIO_DOX.OBJECTTYPES (UID, TABLENAME, NEWHID) of the data source handed in.
Imports TORTERIO.XMLStructure
Namespace DOX.Framework.Core

    Partial Public Class DataTypes
        ''' <summary>The object type with this UID, or Nothing.</summary>
        Public Shared Function SelectObjectType(ds As TORTERIODataSource, container As InfrastructureContainer, typeUid As Guid) As ObjectType
            Dim row As DataRow = ds.GetFirstRow("SELECT * FROM TORTERIO_DOX.OBJECTTYPES WHERE UID=@uid", ds.GetNewParameter("@uid", typeUid))
            If row Is Nothing Then Return Nothing
            Return New ObjectType With {.UID = typeUid, .TableName = Convert.ToString(row("TABLENAME")),
                                        .NewHid = If(row.Table.Columns.Contains("NEWHID"), Convert.ToString(row("NEWHID")), "")}
        End Function
    End Class

End Namespace
