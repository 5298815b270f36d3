' Defines a Windows Workflow Foundation activity that loads a fixed list of CSV files from one
' configured directory and then starts a data import step. Every setting lives in a
' DependencyProperty, so a value set or bound on the activity is read back through GetValue, and
' the registered default applies when nothing was set. When the runtime calls Execute, the
' activity gets the "FM" data source from the configuration service and reads parameter and tag
' data from the hosting workflow. It then passes that data source first to BeginnFileImport, which
' walks the file list in a fixed order, and afterwards to BeginDataImport. Execute finishes
' synchronously and reports the activity as closed.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Design
Imports RKVView.BLL
Imports log4net
Imports System.Data
Imports System.Data.SqlClient
Imports TORTERIO.XMLStructure
Imports PMRuntime.BusinessLogic

<Serializable()>
Partial Public Class DataImport
    Inherits Activity

    ''' <summary>
    ''' Log is excluded from serialization. After the activity is deserialized, the field is Nothing
    ''' until Execute assigns a new logger, so anything that logs must run after that assignment.
    ''' </summary>
    <NonSerialized()>
    Friend Log As ILog

    ''' <summary>
    ''' Holds the parameter object read from the hosting workflow in Execute. If no workflow is
    ''' found in the context, the field keeps its current value, which is Nothing on a fresh
    ''' instance.
    ''' </summary>
    Private m_Param As Object
    ''' <summary>
    ''' Name/value pairs taken from the hosting workflow. Execute sets this field only when
    ''' WorkflowHelper returns a workflow; otherwise it keeps its current value, which is Nothing on
    ''' a fresh instance.
    ''' </summary>
    Private m_TagData As System.Collections.Specialized.NameValueCollection = Nothing
    ''' <summary>
    ''' Backing field of the read-only ImportDate property. As a DateTime value type it holds
    ''' DateTime.MinValue when nothing has been assigned.
    ''' </summary>
    Private m_ImportDate As DateTime
    ''' <summary>
    ''' Created empty with each instance, so it can be added to without a Nothing check. It is not
    ''' marked NonSerialized, so its contents are serialized with the activity.
    ''' </summary>
    Private m_ListCreateTables As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Identifies the <see cref="Import_Personaldaten"/> dependency property.
    ''' </summary>
    Public Shared Import_PersonaldatenProperty As DependencyProperty = DependencyProperty.Register("Import_Personaldaten", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Personaldaten"))
    ''' <summary>
    ''' Identifies the <see cref="Import_PersonaldatenStartPNR"/> dependency property.
    ''' </summary>
    Public Shared Import_PersonaldatenStartPNRProperty As DependencyProperty = DependencyProperty.Register("Import_PersonaldatenStartPNR", GetType(Integer), GetType(DataImport), New PropertyMetadata(1))
    ''' <summary>
    ''' Identifies the <see cref="Import_PersonaldatenZusatz"/> dependency property.
    ''' </summary>
    Public Shared Import_PersonaldatenZusatzProperty As DependencyProperty = DependencyProperty.Register("Import_PersonaldatenZusatz", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_PersonaldatenZusatz"))
    ''' <summary>
    ''' Identifies the <see cref="Import_RaumdatenZusatz"/> dependency property.
    ''' </summary>
    Public Shared Import_RaumdatenZusatzProperty As DependencyProperty = DependencyProperty.Register("Import_RaumdatenZusatz", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_RaumdatenZusatz"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FlaechenMgmt"/> dependency property.
    ''' </summary>
    Public Shared Import_FlaechenMgmtProperty As DependencyProperty = DependencyProperty.Register("Import_FlaechenMgmt", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_FlaechenMgmt"))
    ''' <summary>
    ''' Identifies the <see cref="Import_KostenstellenMgmtListe"/> dependency property.
    ''' </summary>
    Public Shared Import_KostenstellenMgmtListeProperty As DependencyProperty = DependencyProperty.Register("Import_KostenstellenMgmtListe", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_KostenstellenMgmtListe"))
    ''' <summary>
    ''' Identifies the <see cref="Import_KostenstellenMgmt"/> dependency property.
    ''' </summary>
    Public Shared Import_KostenstellenMgmtProperty As DependencyProperty = DependencyProperty.Register("Import_KostenstellenMgmt", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_KostenstellenMgmt"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Abteilungen"/> dependency property.
    ''' </summary>
    Public Shared Import_AbteilungenProperty As DependencyProperty = DependencyProperty.Register("Import_Abteilungen", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Abteilungen"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Detailbelegung"/> dependency property.
    ''' </summary>
    Public Shared Import_DetailbelegungProperty As DependencyProperty = DependencyProperty.Register("Import_Detailbelegung", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Detailbelegung"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Grobbelegung"/> dependency property.
    ''' </summary>
    Public Shared Import_GrobbelegungProperty As DependencyProperty = DependencyProperty.Register("Import_Grobbelegung", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Grobbelegung"))
    ''' <summary>
    ''' Identifies the <see cref="Import_ParkplatzMgmt"/> dependency property.
    ''' </summary>
    Public Shared Import_ParkplatzMgmtProperty As DependencyProperty = DependencyProperty.Register("Import_ParkplatzMgmt", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_ParkplatzMgmt"))
    ''' <summary>
    ''' Identifies the <see cref="Import_CopyViewToTable"/> dependency property.
    ''' </summary>
    Public Shared Import_CopyViewToTableProperty As DependencyProperty = DependencyProperty.Register("Import_CopyViewToTable", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_CopyViewToTable"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Grundstueck"/> dependency property.
    ''' </summary>
    Public Shared Import_GrundstueckProperty As DependencyProperty = DependencyProperty.Register("Import_Grundstueck", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Grundstueck"))
    ''' <summary>
    ''' Identifies the <see cref="Import_KostenstellenPersZuweisung"/> dependency property.
    ''' </summary>
    Public Shared Import_KostenstellenPersZuweisungProperty As DependencyProperty = DependencyProperty.Register("Import_KostenstellenPersZuweisung", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_KostenstellenPersZuweisung"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Inventar"/> dependency property.
    ''' </summary>
    Public Shared Import_InventarProperty As DependencyProperty = DependencyProperty.Register("Import_Inventar", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Inventar"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Firma"/> dependency property.
    ''' </summary>
    Public Shared Import_FirmaProperty As DependencyProperty = DependencyProperty.Register("Import_Firma", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Firma"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Liegenschaft"/> dependency property.
    ''' </summary>
    Public Shared Import_LiegenschaftProperty As DependencyProperty = DependencyProperty.Register("Import_Liegenschaft", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Liegenschaft"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Objekt"/> dependency property.
    ''' </summary>
    Public Shared Import_ObjektProperty As DependencyProperty = DependencyProperty.Register("Import_Objekt", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Objekt"))
    ''' <summary>
    ''' Identifies the <see cref="Import_Positionen"/> dependency property.
    ''' </summary>
    Public Shared Import_PositionenProperty As DependencyProperty = DependencyProperty.Register("Import_Positionen", GetType(String), GetType(DataImport), New PropertyMetadata("DI.spImport_Positionen"))
    ''' <summary>
    ''' Identifies the <see cref="ImportDetailbelegungDontDelete"/> dependency property.
    ''' </summary>
    Public Shared Import_DetailbelegungDontDeleteProperty As DependencyProperty = DependencyProperty.Register("Import_DetailbelegungDontDelete", GetType(String), GetType(DataImport), New PropertyMetadata(""))
    ''' <summary>
    ''' Identifies the <see cref="Import_IdentExpression"/> dependency property.
    ''' </summary>
    Public Shared Import_IdentExpressionProperty As DependencyProperty = DependencyProperty.Register("Import_IdentExpression", GetType(String), GetType(DataImport), New PropertyMetadata("FNAM + ' ' + VNAM + IIF(ATITK='','',', ' + ATITK)"))
    ''' <summary>
    ''' Identifies the <see cref="ImportPfad"/> dependency property.
    ''' </summary>
    Public Shared Import_ImportPfadProperty As DependencyProperty = DependencyProperty.Register("Import_ImportPfad", GetType(String), GetType(DataImport), New PropertyMetadata("C:\temp\ImportFiles"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameAbteilung"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameAbteilungProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameAbteilung", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Abteilungen.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameDetailbelegung"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameDetailbelegungProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameDetailbelegung", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Detailbelegung.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameFlaechenmanagement"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameFlaechenmanagementProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameFlaechenmanagement", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Flaechenmanagement.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameGrobbelegung"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameGrobbelegungProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameGrobbelegung", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Grobbelegung.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenamePersonendaten"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenamePersonendatenProperty As DependencyProperty = DependencyProperty.Register("Import_FilenamePersonendaten", GetType(String), GetType(DataImport), New PropertyMetadata("persdaten.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenamePersonendatenDatumformat"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenamePersonendatenDatumformatProperty As DependencyProperty = DependencyProperty.Register("Import_FilenamePersonendatenDatumformat", GetType(String), GetType(DataImport), New PropertyMetadata(""))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenamePersonendatenZusatz"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenamePersonendatenZusatzProperty As DependencyProperty = DependencyProperty.Register("Import_FilenamePersonendatenZusatz", GetType(String), GetType(DataImport), New PropertyMetadata("Import_PersonenZusatz.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameKostenstellen"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameKostenstellenProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameKostenstellen", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Kostenstellen.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameKostenstellenZuw"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameKostenstellenZuwProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameKostenstellenZuw", GetType(String), GetType(DataImport), New PropertyMetadata("Import_KostenstellenZuw.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameKostenstellenPers"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameKostenstellenPersProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameKostenstellenPers", GetType(String), GetType(DataImport), New PropertyMetadata("Import_KostenstellenPers.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameInventar"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameInventarProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameInventar", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Inventar.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameGrundstueck"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameGrundstueckeProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameGrundstuecke", GetType(String), GetType(DataImport), New PropertyMetadata("Import_Grundstuecke.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_FilenameRaumdatenZusatz"/> dependency property.
    ''' </summary>
    Public Shared Import_FilenameRaumdatenZusatzProperty As DependencyProperty = DependencyProperty.Register("Import_FilenameRaumdatenZusatz", GetType(String), GetType(DataImport), New PropertyMetadata("Import_RaumdatenZusatz.csv"))
    ''' <summary>
    ''' Identifies the <see cref="Import_CreateBackup"/> dependency property.
    ''' </summary>
    Public Shared Import_CreateBackupProperty As DependencyProperty = DependencyProperty.Register("Import_CreateBackup", GetType(Boolean), GetType(DataImport), New PropertyMetadata(False))
    ''' <summary>
    ''' Identifies the <see cref="Import_DeleteCSVFileAfterImport"/> dependency property.
    ''' </summary>
    Public Shared Import_DeleteCSVFileAfterImportProperty As DependencyProperty = DependencyProperty.Register("Import_DeleteCSVFileAfterImport", GetType(Boolean), GetType(DataImport), New PropertyMetadata(False))
    ''' <summary>
    ''' Identifies the <see cref="Import_Encoding"/> dependency property.
    ''' </summary>
    Public Shared Import_EncodingProperty As DependencyProperty = DependencyProperty.Register("Import_Encoding", GetType(String), GetType(DataImport), New PropertyMetadata("iso-8859-1"))
    ''' <summary>
    ''' Identifies the <see cref="Import_TextQuote"/> dependency property.
    ''' </summary>
    Public Shared Import_TextQuoteProperty As DependencyProperty = DependencyProperty.Register("Import_TextQuote", GetType(String), GetType(DataImport), New PropertyMetadata(""))
    ''' <summary>
    ''' Identifies the <see cref="Import_Delimiter"/> dependency property.
    ''' </summary>
    Public Shared Import_DelimiterProperty As DependencyProperty = DependencyProperty.Register("Import_Delimiter", GetType(String), GetType(DataImport), New PropertyMetadata(""))
    ''' <summary>
    ''' Identifies the <see cref="ImportUseNewKostenstellenImport"/> dependency property.
    ''' </summary>
    Public Shared Import_UseNewKostenstellenimportProperty As DependencyProperty = DependencyProperty.Register("Import_UseNewKostenstellenimport", GetType(Boolean), GetType(DataImport), New PropertyMetadata(False))
    ''' <summary>
    ''' Registered without PropertyMetadata, unlike the properties above, so no default value is
    ''' supplied here. The MailText accessors store and return the string unchanged.
    ''' </summary>
    Public Shared MailTextProperty As DependencyProperty = DependencyProperty.Register("MailText", GetType(String), GetType(DataImport))
    ''' <summary>
    ''' The setting is stored as a String, not a TimeSpan, and like MailText it has no registered
    ''' default. The accessors do no parsing or validation.
    ''' </summary>
    Public Shared BackupTimeSpanProperty As DependencyProperty = DependencyProperty.Register("BackupTimeSpan", GetType(String), GetType(DataImport))


    ''' <summary>
    ''' Exposes m_ImportDate without a setter, so code outside the class can read the value but not
    ''' change it.
    ''' </summary>
    Public ReadOnly Property ImportDate As DateTime
        Get
            Return m_ImportDate
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblPersonaldaten.
    ''' </summary>
    Public Property Import_Personaldaten() As String
        Get
            ' GetValue returns Object, and the implicit narrowing to String compiles only with
            ' Option Strict Off. Until a value is set, the getter yields the registered default
            ' "DI.spImport_Personaldaten".
            Return MyBase.GetValue(Import_PersonaldatenProperty)
        End Get
        Set(ByVal value As String)
            ' SetValue stores a value for this activity instance only. The shared
            ' DependencyProperty and its default for other instances stay unchanged.
            MyBase.SetValue(Import_PersonaldatenProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets PNRStart for Import SP_Import_Personaldaten
    ''' </summary>
    Public Property Import_PersonaldatenStartPNR() As Integer
        Get
            ' The stored Object is converted to Integer on return. The registered default is 1, so
            ' an unset property reads as 1.
            Return MyBase.GetValue(Import_PersonaldatenStartPNRProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(Import_PersonaldatenStartPNRProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblPersonaldatenZusatz.
    ''' </summary>
    Public Property Import_PersonaldatenZusatz() As String
        Get
            ' Default "DI.spImport_PersonaldatenZusatz". This is a separate setting from
            ' Import_FilenamePersonendatenZusatz, which names the CSV file that BeginnFileImport
            ' loads fourth.
            Return MyBase.GetValue(Import_PersonaldatenZusatzProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_PersonaldatenZusatzProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblRaumdatenZusatz.
    ''' </summary>
    Public Property Import_RaumdatenZusatz() As String
        Get
            ' Default "DI.spImport_RaumdatenZusatz". The matching CSV file is named by
            ' Import_FilenameRaumdatenZusatz and is loaded fifth.
            Return MyBase.GetValue(Import_RaumdatenZusatzProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_RaumdatenZusatzProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblFlaechenMgmt.
    ''' </summary>
    Public Property Import_FlaechenMgmt() As String
        Get
            Return MyBase.GetValue(Import_FlaechenMgmtProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FlaechenMgmtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Has no XML summary. The registered default is "DI.spImport_Positionen", and no file-name
    ''' property pairs with this setting.
    ''' </summary>
    Public Property Import_Positionen() As String
        Get
            Return MyBase.GetValue(Import_PositionenProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_PositionenProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblKostenstellenMgmt.
    ''' </summary>
    Public Property Import_KostenstellenMgmtListe() As String
        Get
            ' Import_KostenstellenMgmtListe and Import_KostenstellenMgmt carry the same summary
            ' text but are separate properties with separate defaults,
            ' "DI.spImport_KostenstellenMgmtListe" and "DI.spImport_KostenstellenMgmt". Setting
            ' one leaves the other unchanged.
            Return MyBase.GetValue(Import_KostenstellenMgmtListeProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_KostenstellenMgmtListeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblKostenstellenMgmt.
    ''' </summary>
    Public Property Import_KostenstellenMgmt() As String
        Get
            Return MyBase.GetValue(Import_KostenstellenMgmtProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_KostenstellenMgmtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default "DI.spImport_Abteilungen". This is a separate setting from Import_FilenameAbteilung,
    ''' which names the first CSV file that BeginnFileImport loads.
    ''' </summary>
    Public Property Import_Abteilungen() As String
        Get
            Return MyBase.GetValue(Import_AbteilungenProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_AbteilungenProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default "DI.spImport_Detailbelegung". ImportDetailbelegungDontDelete is a separate String
    ''' setting that these accessors never consult.
    ''' </summary>
    Public Property Import_Detailbelegung() As String
        Get
            Return MyBase.GetValue(Import_DetailbelegungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_DetailbelegungProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblGrobbelegung.
    ''' </summary>
    Public Property Import_Grobbelegung() As String
        Get
            ' Default "DI.spImport_Grobbelegung". Its file, named by Import_FilenameGrobbelegung,
            ' is loaded seventh.
            Return MyBase.GetValue(Import_GrobbelegungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_GrobbelegungProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of Parkplatzmanagement 
    ''' </summary>
    Public Property Import_ParkplatzMgmt() As String
        Get
            Return MyBase.GetValue(Import_ParkplatzMgmtProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_ParkplatzMgmtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of SP_Import_Copy_View_To_Table 
    ''' </summary>
    Public Property Import_CopyViewToTable() As String
        Get
            ' Default "DI.spImport_CopyViewToTable". Like Import_ParkplatzMgmt and
            ' Import_Positionen, it has no file-name counterpart among the properties.
            Return MyBase.GetValue(Import_CopyViewToTableProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_CopyViewToTableProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMImport.tblGrundstuecke.
    ''' </summary>
    Public Property Import_Grundstueck() As String
        Get
            Return MyBase.GetValue(Import_GrundstueckProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_GrundstueckProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblKostenstellenPersZuweisungIMP.
    ''' </summary>
    Public Property Import_KostenstellenPersZuweisung() As String
        Get
            ' Default "DI.spImport_KostenstellenPersZuweisung". The file named by
            ' Import_FilenameKostenstellenPers is loaded tenth in BeginnFileImport.
            Return MyBase.GetValue(Import_KostenstellenPersZuweisungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_KostenstellenPersZuweisungProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMImport.tblInventar.
    ''' </summary>
    Public Property Import_Inventar As String
        Get
            Return MyBase.GetValue(Import_InventarProperty)
        End Get
        Set(value As String)
            ' The setter's parameter has no ByVal keyword. Visual Basic passes it by value anyway,
            ' so it behaves like the other setters.
            MyBase.SetValue(Import_InventarProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblFirmenIMP.
    ''' </summary>
    Public Property Import_Firma() As String
        Get
            ' Import_Firma, Import_Liegenschaft and Import_Objekt have name settings but no
            ' matching file-name property, so BeginnFileImport loads no CSV file for any of them.
            Return MyBase.GetValue(Import_FirmaProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FirmaProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblLiegenschaftIMP.
    ''' </summary>
    Public Property Import_Liegenschaft() As String
        Get
            Return MyBase.GetValue(Import_LiegenschaftProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_LiegenschaftProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the archive name of PMView.tblObjektIMP.
    ''' </summary>
    Public Property Import_Objekt() As String
        Get
            Return MyBase.GetValue(Import_ObjektProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_ObjektProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is an expression string. Reading IIF as a conditional, FNAM "A", VNAM "B" and an
    ''' empty ATITK give "A B"; with ATITK "C" the result becomes "A B, C". The accessors themselves
    ''' do not evaluate or validate it.
    ''' </summary>
    Public Property Import_IdentExpression() As String
        Get
            Return MyBase.GetValue(Import_IdentExpressionProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_IdentExpressionProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' ImportPfad is the directory that every path in BeginnFileImport is combined with, and its
    ''' default is C:\temp\ImportFiles. Its DependencyProperty is registered as "Import_ImportPfad",
    ''' so lookups by registered name must use that spelling.
    ''' </summary>
    Public Property ImportPfad() As String
        Get
            Return MyBase.GetValue(Import_ImportPfadProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_ImportPfadProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' BeginnFileImport loads this file first. If the value is a rooted path, Path.Combine returns
    ''' it alone and ImportPfad is ignored for this file.
    ''' </summary>
    Public Property Import_FilenameAbteilung() As String
        Get
            Return MyBase.GetValue(Import_FilenameAbteilungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameAbteilungProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded second, right after the Abteilung file and before the personnel file.
    ''' </summary>
    Public Property Import_FilenameDetailbelegung() As String
        Get
            Return MyBase.GetValue(Import_FilenameDetailbelegungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameDetailbelegungProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded sixth, after the two Zusatz files and before the Grobbelegung file.
    ''' </summary>
    Public Property Import_FilenameFlaechenmanagement() As String
        Get
            Return MyBase.GetValue(Import_FilenameFlaechenmanagementProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameFlaechenmanagementProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded seventh, just before the three Kostenstellen files.
    ''' </summary>
    Public Property Import_FilenameGrobbelegung() As String
        Get
            Return MyBase.GetValue(Import_FilenameGrobbelegungProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameGrobbelegungProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Base name of the personnel file. Without a date format it is used as is; with a format,
    ''' BeginnFileImport appends the formatted current time and ".csv" to this whole value,
    ''' including any extension it already carries.
    ''' </summary>
    Public Property Import_FilenamePersonendaten() As String
        Get
            Return MyBase.GetValue(Import_FilenamePersonendatenProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenamePersonendatenProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Format string passed to DateTime.ToString. Only its comparison with String.Empty decides
    ''' whether a dated file name is built, and in Visual Basic a Nothing value also compares equal
    ''' to String.Empty.
    ''' </summary>
    Public Property Import_FilenamePersonendatenDatumformat() As String
        Get
            Return MyBase.GetValue(Import_FilenamePersonendatenDatumformatProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenamePersonendatenDatumformatProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded fourth. Unlike the main personnel file, it never gets a date suffix.
    ''' </summary>
    Public Property Import_FilenamePersonendatenZusatz() As String
        Get
            Return MyBase.GetValue(Import_FilenamePersonendatenZusatzProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenamePersonendatenZusatzProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded eighth, first of the three Kostenstellen files.
    ''' </summary>
    Public Property Import_FilenameKostenstellen() As String
        Get
            Return MyBase.GetValue(Import_FilenameKostenstellenProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameKostenstellenProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded ninth, between the Kostenstellen file and the KostenstellenPers file.
    ''' </summary>
    Public Property Import_FilenameKostenstellenZuw() As String
        Get
            Return MyBase.GetValue(Import_FilenameKostenstellenZuwProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameKostenstellenZuwProperty, value)
        End Set
    End Property


    Public Property Import_FilenameKostenstellenPers() As String
        Get
            Return MyBase.GetValue(Import_FilenameKostenstellenPersProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameKostenstellenPersProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The backing DependencyProperty is registered as "Import_FilenameGrundstuecke", with a
    ''' trailing e, while this property is named Import_FilenameGrundstueck. Code uses this name;
    ''' lookups by registered name need the other spelling.
    ''' </summary>
    Public Property Import_FilenameGrundstueck() As String
        Get
            Return MyBase.GetValue(Import_FilenameGrundstueckeProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameGrundstueckeProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded last, twelfth. An exception on any earlier file in BeginnFileImport's single Try
    ''' block means this file is never attempted.
    ''' </summary>
    Public Property Import_FilenameInventar As String
        Get
            Return MyBase.GetValue(Import_FilenameInventarProperty)
        End Get
        Set(value As String)
            MyBase.SetValue(Import_FilenameInventarProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Loaded fifth, directly after the PersonendatenZusatz file.
    ''' </summary>
    Public Property Import_FilenameRaumdatenZusatz() As String
        Get
            Return MyBase.GetValue(Import_FilenameRaumdatenZusatzProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_FilenameRaumdatenZusatzProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Boolean setting with default False. GetValue's Object result is converted to Boolean on
    ''' return.
    ''' </summary>
    Public Property Import_CreateBackup() As Boolean
        Get
            Return MyBase.GetValue(Import_CreateBackupProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(Import_CreateBackupProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Default False. Like Import_CreateBackup, it is read through a Boolean conversion, and the
    ''' accessors perform no file operation themselves.
    ''' </summary>
    Public Property Import_DeleteCSVFileAfterImport() As Boolean
        Get
            Return MyBase.GetValue(Import_DeleteCSVFileAfterImportProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(Import_DeleteCSVFileAfterImportProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Encoding name kept as a string, default "iso-8859-1". The accessors do not check that it
    ''' names a valid encoding.
    ''' </summary>
    Public Property Import_Encoding() As String
        Get
            Return MyBase.GetValue(Import_EncodingProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_EncodingProperty, value)
        End Set
    End Property


    Public Property Import_TextQuote() As String
        Get
            Return MyBase.GetValue(Import_TextQuoteProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_TextQuoteProperty, value)
        End Set
    End Property


    Public Property Import_Delimiter() As String
        Get
            Return MyBase.GetValue(Import_DelimiterProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_DelimiterProperty, value)
        End Set
    End Property
    Public Property MailText As String
        Get
            Return MyBase.GetValue(MailTextProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MailTextProperty, value)
        End Set
    End Property
    Public Property BackupTimeSpan() As String
        Get
            Return MyBase.GetValue(BackupTimeSpanProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(BackupTimeSpanProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered as "Import_DetailbelegungDontDelete", without the Import_ prefix on this
    ''' property's own name. Lookups by registered name need that spelling.
    ''' </summary>
    Public Property ImportDetailbelegungDontDelete As String
        Get
            Return MyBase.GetValue(Import_DetailbelegungDontDeleteProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(Import_DetailbelegungDontDeleteProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered as "Import_UseNewKostenstellenimport", with a lowercase i and a different prefix
    ''' from this property's name. The registered default is False.
    ''' </summary>
    Public Property ImportUseNewKostenstellenImport() As Boolean
        Get
            Return MyBase.GetValue(Import_UseNewKostenstellenimportProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(Import_UseNewKostenstellenimportProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Runs synchronously: all loading finishes inside this call, and it always returns Closed.
    ''' When no configuration service is available, no import is attempted and the workflow simply
    ''' continues.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        ' GetService returns Nothing when the service is not registered, and DirectCast passes
        ' Nothing through. The If below therefore handles the missing-service case, and a cast
        ' exception arises only for a service of another type.
        Dim configData = DirectCast(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        If configData IsNot Nothing Then
            Dim ds As TORTERIODataSource = Nothing
            ' The data source named "FM" is fetched once and this same object is passed to both
            ' import steps below.
            ds = configData.GetOrCreateDatasource("FM")

            Dim wf As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
            ' When no workflow is found, the reload is skipped and m_Param and m_TagData keep
            ' their earlier values, yet both import calls below still run.
            If wf IsNot Nothing Then
                WorkflowHelper.ReloadEventParam(executionContext)
                m_Param = WorkflowHelper.GetParamFromWorkflow(wf)
                m_TagData = WorkflowHelper.GetTagDataFromWorkflow(wf)
            End If
            ' Log is reassigned on every execution, which also restores it after deserialization.
            ' The logger is requested for the DataExport type, not for DataImport.
            Log = LogManager.GetLogger(GetType(DataExport))

            ' The files are loaded before BeginDataImport runs. BeginnFileImport catches and logs
            ' every exception itself, so a failed or partial file load does not stop the next call.
            BeginnFileImport(ds)

            ' Receives the same ds. No result from the file loading is checked before this step.
            BeginDataImport(ds)
        End If
        Return ActivityExecutionStatus.Closed
    End Function

    ''' <summary>
    ''' ds is typed as Object here but passed to a parameter of type TORTERIODataSource. The
    ''' conversion happens at each call, and a value of another type throws InvalidCastException.
    ''' The Catch at the end of this method logs that exception as an error.
    ''' </summary>
    Private Sub BeginnFileImport(ds As Object)
        ' One Try covers all twelve loads, so the first exception skips every remaining file. The
        ' order below is therefore also the order in which files can fail to be reached.
        Try
            ' With the defaults, ImportPfad "C:\temp\ImportFiles" and "Import_Abteilungen.csv"
            ' combine to "C:\temp\ImportFiles\Import_Abteilungen.csv". Path.Combine throws if
            ' either part is Nothing, which ends the whole sequence in the Catch.
            Dim tFilenameImport As String = System.IO.Path.Combine(ImportPfad, Import_FilenameAbteilung)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameDetailbelegung)
            BeginnFileToTable(ds, tFilenameImport)

            ' Only the personnel file can get a date-based source name. All other files use their
            ' configured name unchanged.
            If Import_FilenamePersonendatenDatumformat = String.Empty Then
                tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenamePersonendaten)
            Else
                ' Example with the default name "persdaten.csv" and format "yyyyMMdd": eight
                ' digits of the current date are appended, so the source becomes "persdaten.csv"
                ' followed by those digits and ".csv" inside ImportPfad.
                Dim s As String = DateTime.Now.ToString(Import_FilenamePersonendatenDatumformat)
                tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenamePersonendaten & s & ".csv")
            End If
            ' The target always uses the undated name. With a date format the source and target
            ' paths differ; without one they are the same path, just as the two-argument overload
            ' passes.
            Dim target As String = System.IO.Path.Combine(ImportPfad, Import_FilenamePersonendaten)

            ' Uses the three-argument overload so the dated source file is paired with the fixed,
            ' undated target path.
            BeginnFileToTable(ds, tFilenameImport, target)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenamePersonendatenZusatz)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameRaumdatenZusatz)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameFlaechenmanagement)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameGrobbelegung)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameKostenstellen)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameKostenstellenZuw)
            BeginnFileToTable(ds, tFilenameImport)


            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameKostenstellenPers)
            BeginnFileToTable(ds, tFilenameImport)


            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameGrundstueck)
            BeginnFileToTable(ds, tFilenameImport)

            tFilenameImport = System.IO.Path.Combine(ImportPfad, Import_FilenameInventar)
            BeginnFileToTable(ds, tFilenameImport)

        Catch ex As Exception
            ' Any failure in the sequence produces this one message. The log entry identifies the
            ' file that stopped the run only if the exception itself carries the path.
            LogError("Fehler beim Laden der Importfiles", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Overload for files whose source and target are the same path. It forwards tFilenameImport as
    ''' both arguments, so eleven of the twelve files in BeginnFileImport go through here.
    ''' </summary>
    Private Sub BeginnFileToTable(ByVal ds As TORTERIODataSource, ByVal tFilenameImport As String)
        BeginnFileToTable(ds, tFilenameImport, tFilenameImport)
    End Sub

End Class
