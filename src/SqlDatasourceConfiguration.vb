' Holds the connection settings of one named SQL Server data source as XML attributes and builds a
' data source object from them. A collection class lists several such entries under a namespaced
' root. BaseSequentialWorkflowActivity walks such a list by Name when it closes connections, and
' CreateDataSource turns one entry into a data source object.
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.312"),
 System.SerializableAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class SqlDatasourceConfiguration

#Region "Default Connection Parameters / Attributes"
    ''' <summary>
    ''' Name defaults to empty text rather than Nothing when the attribute is absent, and it is the
    ''' key by which data sources are fetched on unload.
    ''' </summary>
    Private m_Name As String = ""


    <System.Xml.Serialization.XmlAttributeAttribute("name")>
    Public Property Name() As String
        Get
            Return Me.m_Name
        End Get
        Set(ByVal value As String)
            Me.m_Name = value
        End Set
    End Property

    Private m_ServerName As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="servername")>
    Public Property ServerName() As String
        Get
            Return Me.m_ServerName
        End Get
        Set(ByVal value As String)
            Me.m_ServerName = value
        End Set
    End Property

    Private m_DefaultDatabase As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="defaultdatabase")>
    Public Property DefaultDatabase() As String
        Get
            Return Me.m_DefaultDatabase
        End Get
        Set(ByVal value As String)
            Me.m_DefaultDatabase = value
        End Set
    End Property

    Private m_UserName As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="username")>
    Public Property UserName() As String
        Get
            Return Me.m_UserName
        End Get
        Set(ByVal value As String)
            Me.m_UserName = value
        End Set
    End Property

    Private m_PassWd As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="passwd")>
    Public Property PassWd() As String
        Get
            Return Me.m_PassWd
        End Get
        Set(ByVal value As String)
            Me.m_PassWd = value
        End Set
    End Property

    Private m_IntegratedSecurity As Boolean

    ''' <summary>
    ''' The flag is stored as a Boolean but exposed as a String, so the attribute text passes
    ''' through CBool. "true", "False" or "1" parse, any other text throws InvalidCastException
    ''' during deserialization, and Get returns "True" or "False". Without the attribute the flag
    ''' stays False.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="integratedsecurity")>
    Public Property IntegratedSecurity() As String
        Get
            Return CStr(Me.m_IntegratedSecurity)
        End Get
        Set(ByVal value As String)
            Me.m_IntegratedSecurity = CBool(value)
        End Set
    End Property

    Private m_MaxPoolSize As Integer

    ''' <summary>
    ''' MaxPoolSize is 0 when the attribute is absent, and CreateDataSource treats 0 or less as a
    ''' signal to leave the data source's own pool size unchanged.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="maxpoolsize")>
    Public Property MaxPoolSize() As Integer
        Get
            Return Me.m_MaxPoolSize
        End Get
        Set(ByVal value As Integer)
            Me.m_MaxPoolSize = value
        End Set
    End Property

    'Vorhandener Connnection String anstatt der Einzelseinstellungen
    Private m_ConnectionString As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="connectionString")>
    Public Property ConnectionString() As String
        Get
            Return Me.m_ConnectionString
        End Get
        Set(ByVal value As String)
            Me.m_ConnectionString = value
        End Set
    End Property


#End Region

    Private m_LocalDBConnectionString As String

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="localdbconnectionString")>
    Public Property LocalDBConnectionString() As String
        Get
            Return Me.m_LocalDBConnectionString
        End Get
        Set(ByVal value As String)
            Me.m_LocalDBConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the data source only from server, database and, when integrated security is off, user
    ''' name and password. The connection string properties are not read here, and each call returns
    ''' a new object.
    ''' </summary>
    Public Function CreateDataSource() As TORTERIO.XMLStructure.TORTERIODataSource
        Dim ds As TORTERIO.XMLStructure.TORTERIODataSource
        ' With integrated security on, the two-argument constructor is used and the stored
        ' credentials are ignored.
        If Me.m_IntegratedSecurity Then
            ds = New TORTERIO.XMLStructure.TORTERIOSqlServerDS(Me.m_ServerName, Me.m_DefaultDatabase)
        Else
            ds = New TORTERIO.XMLStructure.TORTERIOSqlServerDS(Me.m_ServerName, Me.m_DefaultDatabase, Me.m_UserName, Me.m_PassWd)
        End If
        If Me.MaxPoolSize > 0 Then
            ' The cast always succeeds, since both branches above create a
            ' TORTERIOSqlServerDS.
            CType(ds, TORTERIO.XMLStructure.TORTERIOSqlServerDS).MaxPoolSize = Me.MaxPoolSize
        End If
        Return ds
    End Function
End Class
''' <summary>
''' Datasources is Nothing when the DatasourceConfigurations element is absent. The unload loop in
''' BaseSequentialWorkflowActivity then ends in its Catch.
''' </summary>
<System.SerializableAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.alsavex.at/schema/default/SqlDatasourceConfiguration", IsNullable:=False)>
    Public Class SqlDatasourceConfigurationCollection
    Private m_DSConfigs() As SqlDatasourceConfiguration

    <System.Xml.Serialization.XmlArrayAttribute(ElementName:="DatasourceConfigurations", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),
     System.Xml.Serialization.XmlArrayItemAttribute("Datasource", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property Datasources() As SqlDatasourceConfiguration()
        Get
            Return Me.m_DSConfigs
        End Get
        Set(ByVal value As SqlDatasourceConfiguration())
            Me.m_DSConfigs = value
        End Set
    End Property
End Class
