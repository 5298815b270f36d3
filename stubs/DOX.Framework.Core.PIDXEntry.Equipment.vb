' Stand-in for the host platform's DOX.Framework.Core.PIDXEntry (a row of the element index
' TORTERIO_DOX.PIDX, UID/HID/TypeUID in PIDXEntry.Entry.vb) with its type enum. WriteToDB inserts or updates the row as
' parameterised SQL through the data source (InsertUpateManager); given the entry as stored, an
' update leaves out the columns whose value it already has.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Public Enum PIDXEntryType
        Device = 1
        TemplateDevice = 2
    End Enum

    Partial Public Class PIDXEntry
        Public Property Name As String
        Public Property Description As String
        Public Property Childs As Integer?
        Public Property Intend As Integer?
        Public Property State As Integer?
        Public Property EntryType As PIDXEntryType?
        Public Property SerialNr2 As String

        Public Sub New(device As ITGADevice, state As PIDXEntryState)
            Me.New(device.UID.ToString(), device.HID.ToString(), Nothing, device.TypeUID, device.Name, Nothing, Nothing, state, PIDXEntryType.Device)
        End Sub

        Public Sub New(uid As String, hid As String, childs As Integer?, typeUid As Guid, name As String, description As String, intend As Integer?, state As Integer?, entryType As PIDXEntryType)
            Me.UID = Guid.Parse(uid) : Me.HID = New HID(hid) : Me.Childs = childs : Me.TypeUID = typeUid : Me.Name = name
            Me.Description = description : Me.Intend = intend : Me.State = state : Me.EntryType = entryType
        End Sub

        Public Sub WriteToDB(ds As TORTERIODataSource, mode As InsertUpateManager.Mode)
            WriteToDB(ds, Nothing, mode)
        End Sub

        Public Sub WriteToDB(ds As TORTERIODataSource, existing As PIDXEntry, mode As InsertUpateManager.Mode)
            Dim old As Dictionary(Of String, Object) = If(existing Is Nothing, New Dictionary(Of String, Object), existing.Columns())
            Dim im As New InsertUpateManager(ds, "TORTERIO_DOX.PIDX")
            For Each c In Columns()
                If mode = InsertUpateManager.Mode.UPDATE AndAlso old.ContainsKey(c.Key) AndAlso Equals(old(c.Key), c.Value) Then Continue For
                im.AddDataParameter(c.Key, c.Value)
            Next
            im.AddConditionalParameter("UID", UID, mode)
            im.PerformMode(mode, True, 0)
        End Sub

        ''' <summary>The columns this entry has a value for.</summary>
        Private Function Columns() As Dictionary(Of String, Object)
            Dim c As New Dictionary(Of String, Object)
            If HID IsNot Nothing AndAlso HID.ToString() <> "" Then c("HID") = HID.ToString()
            If TypeUID <> Guid.Empty Then c("TYPE_UID") = TypeUID
            If Name IsNot Nothing Then c("NAME") = Name
            If Description IsNot Nothing Then c("DESCRIPTION") = Description
            If Childs.HasValue Then c("CHILDS") = Childs.Value
            If Intend.HasValue Then c("INTEND") = Intend.Value
            If State.HasValue Then c("STATE") = State.Value
            If EntryType.HasValue Then c("HID_TYPEID") = CInt(EntryType.Value)
            If SerialNr2 IsNot Nothing Then c("SERIALNR2") = SerialNr2
            Return c
        End Function
    End Class

End Namespace
