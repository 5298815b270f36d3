Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

''' <summary>
''' Describes a template device that is written as a PIDX entry plus a matching OT_IT_KOMPONENTE
''' row, with both keyed by the material number under a parent template.
''' </summary>
Public Class PIDXTemplateDevice

#Region "Properties"
    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _ParentTemplate As String
    Private Property ParentTemplate As String
        Get
            Return _ParentTemplate
        End Get
        Set(value As String)
            _ParentTemplate = value
        End Set
    End Property

    Private _TypeUID As Guid
    Private Property TypeUID As Guid
        Get
            Return _TypeUID
        End Get
        Set(value As Guid)
            _TypeUID = value

        End Set
    End Property

    Private _UID As Guid
    Public Property UID As Guid
        Get
            Return _UID
        End Get
        Set(value As Guid)
            _UID = value
        End Set
    End Property

    Private _Materialnummer As String
    Public Property Materialnummer As String
        Get
            Return _Materialnummer
        End Get
        Set(value As String)
            _Materialnummer = value
        End Set
    End Property

    ''' <summary>
    ''' Built from the parent template HID and the material number. Parent "T1" with material number
    ''' "4711" gives "T1-4711", and a missing material number gives "T1-".
    ''' </summary>
    Public ReadOnly Property HID As String
        Get
            Return ParentTemplate & "-" & Materialnummer
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Arguments are Object and converted implicitly on assignment. ds and ParentTemplate must be
    ''' set before GetTypeUID runs, because its query uses both.
    ''' </summary>
    Public Sub New(ByVal ds As Object, ByVal templatename As Object, ByVal parenttemplatehid As Object, Optional ByVal matnr As Object = Nothing)
        Me.Name = templatename
        Me.ParentTemplate = parenttemplatehid
        Me.UID = System.Guid.NewGuid
        Me.ds = ds
        Me.Materialnummer = matnr

        GetTypeUID()
    End Sub
#End Region

#Region "Private Methods"
    Private ds As TORTERIODataSource
    Private Sub GetTypeUID()
        ' Takes type_uid from a row whose hid starts with the parent HID plus "-" at intend 2,
        ' excluding the one listed type_uid. With no ORDER BY, any matching row may be the one
        ' returned.
        Me.TypeUID = ds.GetValue("select top 1 type_uid from torterio_dox.pidx where hid like @parenthid + '-' + '%' and intend = 2 and type_uid <> '00000000-0000-0000-0004-000000002000'",
                                 {ds.GetNewParameter("@parenthid", Me.ParentTemplate)})
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Refuses a material number that is already recorded on a component, then inserts the PIDX
    ''' entry before the component row.
    ''' </summary>
    Public Sub WriteToDB()
        Try
            Dim pidx As New PIDXEntry(Me.UID.ToString, Me.HID, 0, Me.TypeUID, Me.Name, Me.Name, 0, 10, PIDXEntryType.TemplateDevice)
            If FMCommon.IsSomething(ds.GetValue("select hid from torterio_dox.ot_it_komponente where sapmatnrtemplate = @matnr",
                                                {ds.GetNewParameter("matnr", Me.Materialnummer)})) Then
                Throw New System.Data.ConstraintException(String.Format("Vorlagegerät kann nicht angelegt werden. Materialnummer {0} existiert bereits.", Me.Materialnummer))
            End If

            pidx.WriteToDB(ds, InsertUpateManager.Mode.INSERT)
            WriteToKomponente()
        Catch ex As System.Data.ConstraintException
            Throw ex
        Catch ex As Exception
            Throw New Exception(String.Format("Konnte Vorlage {0} nicht speichern.", Me.HID), ex)
        End Try

    End Sub

    ''' <summary>
    ''' The component row reuses this device's UID and HID, so it matches the PIDX entry written
    ''' just before.
    ''' </summary>
    Private Sub WriteToKomponente()
        Dim Manager As InsertUpateManager = New InsertUpateManager(Me.ds, "TORTERIO_DOX.OT_IT_KOMPONENTE")
        Manager.AddDataParameter("UID", Me.UID)
        Manager.AddDataParameter("HID", Me.HID)
        Manager.AddDataParameter("SAPMATNRTemplate", Me.Materialnummer)

        Manager.PerformInsert()
    End Sub

    ''' <summary>
    ''' Equality depends on the material number alone, so devices with different names or parents
    ''' but the same number are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return CType(obj, PIDXTemplateDevice).Materialnummer = Me.Materialnummer
    End Function

    ''' <summary>
    ''' Matches Equals by hashing the material number, with Nothing treated as an empty string.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return If(Me.Materialnummer, String.Empty).GetHashCode()
    End Function
#End Region

End Class
