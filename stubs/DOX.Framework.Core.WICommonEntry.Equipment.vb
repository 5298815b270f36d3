' Stand-in for the host platform's DOX.Framework.Core.WICommonEntry: the common inventory data of an
' element (TORTERIO_DOX.OT_WI_COMMON, keyed by the element's UID). Built from a device, it takes
' the device's properties of the same names; WriteToDB inserts or updates the row as parameterised
' SQL (InsertUpateManager), an update leaving out the values the stored entry already has.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Partial Public Class WICommonEntry
        Private ReadOnly m_ds As TORTERIODataSource
        Public Property UID As Guid
        Public Property Anschaffungsdatum As Date?
        Public Property Baujahr As Date?
        Public Property Inbetriebnahme As Date?
        Public Property TechLebensende As Date?
        Public Property Hersteller As String
        Public Property Kostenstelle As String
        Public Property Pruefnummer As String
        Public Property Typenbezeichnung As String

        Public Sub New()
        End Sub

        Public Sub New(ds As TORTERIODataSource, device As ITGADevice)
            m_ds = ds
            UID = device.UID
            For Each p In GetType(WICommonEntry).GetProperties()
                Dim source = device.GetType().GetProperty(p.Name)
                If p.Name <> "UID" AndAlso source IsNot Nothing AndAlso source.PropertyType Is p.PropertyType Then p.SetValue(Me, source.GetValue(device))
            Next
        End Sub

        Public Sub WriteToDB(mode As InsertUpateManager.Mode, existing As WICommonEntry)
            Dim im As New InsertUpateManager(m_ds, "TORTERIO_DOX.OT_WI_COMMON")
            Dim changed As Integer = 0
            For Each c In Columns()
                If mode = InsertUpateManager.Mode.UPDATE AndAlso existing IsNot Nothing AndAlso Equals(existing.Columns()(c.Key), c.Value) Then Continue For
                im.AddDataParameter(c.Key, If(c.Value, DBNull.Value))
                changed += 1
            Next
            If changed = 0 Then Return
            im.AddConditionalParameter("UID", UID, mode)
            im.PerformMode(mode, False, 0)
        End Sub

        Private Function Columns() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"ANSCHAFFUNGSDATUM", Anschaffungsdatum}, {"BAUJAHR", Baujahr}, {"INBETRIEBNAME", Inbetriebnahme},
                {"TECHLEBENSENDE", TechLebensende}, {"HERSTELLER", Hersteller}, {"KOSTENSTELLE", Kostenstelle},
                {"PRUEFNUMMER", Pruefnummer}, {"TYPENBEZEICHNUNG", Typenbezeichnung}}
        End Function
    End Class

End Namespace
