' Represents one equipment item being imported into the DOX device model. It is built from an
' equipment number, a construction type, a room, an API identifier and a data row describing any
' record that already exists. The constructor classifies the item by number length. For an
' existing record it copies that row's master data and takes the parent from the stored HID; for a
' new item it resolves the type UID and the parent HID by queries on the data source. Name and HID
' are computed from Nummer, Description and ParentHID, and their setters discard any assigned
' value.
Imports DOX.Framework.Core
Imports TORTERIO.XMLStructure

Friend Class TalneTroEquipment
    Implements DOX.Framework.Core.ITGADevice

    Public Property Type As EquipmentType
    Public Property ParentHID As HID
    ''' <summary>
    ''' Chosen in the constructor from the equipment number length: 6 gives Anlage, 10 gives
    ''' Baugruppe, 12 gives Bautechnik.
    ''' </summary>
    Public Enum EquipmentType
        Anlage
        Baugruppe
        Bautechnik
    End Enum
    Public Property Exists As Boolean
    Public Property TypeUID As Guid Implements DOX.Framework.Core.ITGADevice.TypeUID
    Public Property UID As Guid Implements DOX.Framework.Core.ITGADevice.UID
    Public Property Name As String Implements DOX.Framework.Core.ITGADevice.Name
        Get
            ' For example, Nummer "123456" and Description "Pumpe" give "123456 - Pumpe".
            Return Me.Nummer + " - " + Me.Description
        End Get
        Set(value As String)

        End Set
    End Property
    Public Property HID As HID Implements DOX.Framework.Core.ITGADevice.HID
        Get
            ' Appends Nummer to the parent's HID text after a hyphen, with hyphens inside Nummer
            ' turned into underscores so the number stays one segment.
            Return New HID(String.Format("{0}-{1}", Me.ParentHID.ToString, Me.Nummer.Replace("-", "_")))
        End Get
        Set(value As HID)

        End Set
    End Property
    Public Property Raum As String
    Public Property API_UID As Guid
    Public Property Nummer As String
    Public Property ConstructionType As String
    Public Property ExistingPIDXEntry As PIDXEntry
    Public Property ExistingWIEntry As WICommonEntry
    Public Property Description As String
    Public Property Anschaffungsdatum As Date?
    Public Property TechLebensende As Date?
    Public Property Inbetriebnahme As Date?
    Public Property Kostenstelle As String
    Public Property Typenbezeichnung As String
    Public Property Pruefnummer As String
    Public Property Baujahr As Date?
    Public Property Hersteller As String Implements DOX.Framework.Core.ITGADevice.Hersteller
    Public ReadOnly Property Gewerk As String
        Get
            ' The fourth character of Nummer (index 3) as a one-character string; every accepted
            ' number length provides it.
            Return Me.Nummer(3)
        End Get
    End Property

    Public ReadOnly Property Objekt As String
        Get
            ' The first ten characters of Raum; Substring throws when Raum is shorter than ten
            ' characters.
            Return Me.Raum.Substring(0, 10)
        End Get
    End Property


    Private Property Raeume As Dictionary(Of String, String)
    Private Property Types As Dictionary(Of String, Guid)
    Private Property ds As TORTERIODataSource
    Public Sub New(ds As TORTERIODataSource, equipmentnumber As String, constype As String, raum As String, apiuid As Guid, dr As DataRow)
        Me.ds = ds


        ' Any length other than 6, 10 or 12 throws before any other property is set.
        Select Case equipmentnumber.Length
            Case 6
                Me.Type = EquipmentType.Anlage
            Case 10
                Me.Type = EquipmentType.Baugruppe
            Case 12
                Me.Type = EquipmentType.Bautechnik
            Case Else
                Throw New ArgumentException(String.Format("Die angegebene Equipmentnummer hat {0} Stellen, erwartet: 6, 10 oder 12.", equipmentnumber.Length))
        End Select
        Me.Nummer = equipmentnumber


        ' The item counts as existing when the row's uid holds a value, and then it keeps that
        ' UID.
        Me.Exists = BLL.FMCommon.IsSomething(dr("uid"))
        Me.UID = If(Me.Exists, dr("uid"), Guid.NewGuid)
        ' A room is required only for new items, because GetParent builds the parent HID from
        ' Objekt, which reads Raum.
        If Not BLL.FMCommon.IsSomething(raum) AndAlso Not Me.Exists Then
            Throw New ArgumentException(String.Format("Das angegebene Equipment hat keine Raumzuweisung. Kann daher nicht importiert werden."))
        End If
        Me.Raum = raum
        Me.ConstructionType = constype
        Me.API_UID = apiuid
        ' Existing items take their name and master data from the row, with DBNull turned into
        ' Nothing, and derive the parent from the stored HID. New items instead query the type and
        ' the parent.
        If Me.Exists Then
            Me.ExistingPIDXEntry = New PIDXEntry With {.Name = dr.Item("name").ToString}
            Me.ExistingWIEntry = New WICommonEntry With {
                .Anschaffungsdatum = If(IsDBNull(dr("anschaffungsdatum")), Nothing, dr("anschaffungsdatum")),
                .Baujahr = If(IsDBNull(dr("baujahr")), Nothing, dr("baujahr")),
                .Inbetriebnahme = If(IsDBNull(dr("inbetriebname")), Nothing, dr("inbetriebname")),
                .Hersteller = dr.Item("hersteller").ToString,
                .TechLebensende = If(IsDBNull(dr.Item("techlebensende")), Nothing, dr("techlebensende")),
                .Kostenstelle = dr.Item("kostenstelle").ToString,
                .Pruefnummer = dr.Item("pruefnummer").ToString,
                .Typenbezeichnung = dr.Item("typenbezeichnung").ToString
                }
            Me.ParentHID = HID.GetHIDParent(New HID(dr("hid")))
        Else
            Me.TypeUID = Me.GetTypeUID
            ' Replaces the random Guid assigned above with the API identifier.
            Me.UID = apiuid
            Me.ParentHID = Me.GetParent
        End If

    End Sub
    Public Function GetTypeUID() As Guid
        ' Matches the type by exact description; a missing row or a NULL value throws.
        Dim result = Me.ds.GetValue("select type_uid from torterio_dox.types where description = @desc", Me.ds.GetNewParameter("desc", Me.ConstructionType))
        If result Is Nothing OrElse IsDBNull(result) Then
            Throw New Exception(String.Format("Es wurde kein Type für {0} gefunden.", Me.ConstructionType))
        End If
        Return result

    End Function
    ''' <summary>
    ''' For Anlage and Bautechnik, the parent must be an existing pidx HID
    ''' "01-&lt;Objekt&gt;-&lt;Gewerk&gt;"; for example, a Raum beginning "ABCDEFGHIJ" with Nummer
    ''' "XYZ4…" gives "01-ABCDEFGHIJ-4". For a Baugruppe, the parent is the pidx entry whose
    ''' serialnr2 equals the first six characters of Nummer.
    ''' </summary>
    Public Function GetParent() As HID
        Dim strsql As String = ""
        Dim parameter As System.Data.Common.DbParameter
        Select Case Me.Type
            Case EquipmentType.Anlage
                strsql = "select hid from torterio_dox.pidx where hid = @hid"
                parameter = Me.ds.GetNewParameter("@hid", String.Format("01-{0}-{1}", Me.Objekt, Me.Gewerk))
            Case EquipmentType.Bautechnik
                strsql = "select hid from torterio_dox.pidx where hid = @hid"
                parameter = Me.ds.GetNewParameter("@hid", String.Format("01-{0}-{1}", Me.Objekt, Me.Gewerk))
            Case EquipmentType.Baugruppe
                strsql = "select hid from torterio_dox.pidx where serialnr2 = @anlagennr"
                parameter = Me.ds.GetNewParameter("@anlagennr", Me.Nummer.Substring(0, 6))
            Case Else
                Throw New Exception("Es wurde kein Equipmenttype angegeben")
        End Select
        Dim parentValue = Me.ds.GetValue(strsql, parameter)
        ' Throws when the query returns no usable value, so a new item is never created without a
        ' parent.
        If BLL.FMCommon.IsSomething(parentValue) = False Then
            Throw New Exception(String.Format("Es wurde kein passendes Überelement gefunden"))
        End If
        Return New HID(parentValue)
    End Function

End Class
