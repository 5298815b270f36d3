' Workflow activity that imports CSV attachments not yet marked as imported from
' T_PM_EMAIL_ATTACHEMENT_GRAPH in the FM data source into the ADE data source, together with the
' XML-serializable types of the consumption record schema whose positions the XML import in
' Energiedatenimport reads. Execute opens both data sources and initializes ADECommon with ADE
' before ImportFiles runs; ImportFiles queries the pending rows and hands each to ImportZalsaVex.
' ImportZalsaVex picks the node name and column positions from the attachment's mailname, writes
' one bulk row per record under a new Statistik node, and sets the row's imported flag only after
' the bulk insert succeeds, so failed attachments are selected again on the next run.
Imports System.Globalization
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core.ModuleLayers.GNR
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Serialization
Imports DOX.Framework.Core.Framework
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration
Imports TORTERIO.BLL
Imports log4net
Imports ADECommon

<Serializable()> Public Class EnergiedatenimportBulk
    Inherits Activity

    <NonSerialized()> Friend Log As ILog

    ''' <summary>
    ''' m_dsAde receives the bulk rows and m_ds holds the attachment table; both are set in Execute
    ''' before ImportFiles uses them.
    ''' </summary>
    Public m_dsAde As TORTERIO.XMLStructure.TORTERIODataSource
    Public m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim ConfigService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        Dim context As IBaseWorkflowActivity = WorkflowHelper.GetWorkflowFromContext(executionContext)
        Try
            m_dsAde = ConfigService.GetOrCreateDatasource("ADE")
            m_ds = ConfigService.GetOrCreateDatasource("FM")

            ' ADECommon must point at ADE before ImportFiles, because every CreateLogSource,
            ' CreateNode and bulk call goes through it.
            ADECommon.DataInterface.InitDataSource(m_dsAde)

            ImportFiles()

            ' Closed is returned once every pending attachment has been handled, including those
            ' whose import was only logged as a warning.
            Return ActivityExecutionStatus.Closed
        Catch ex As Exception
            ' An exception that escapes ImportFiles, including the one rethrown for a single
            ' attachment, is logged and faults the whole activity.
            LogHandler.LogError(GetType(String), "Fehler beim Energiedatenimport", ex)
            Return ActivityExecutionStatus.Faulting
        End Try
    End Function

    Private Sub ImportFiles()
        Dim dtFiles As DataTable = SelectInboxAttachmentsGraph()
        ' ImportZalsaVex catches and logs its own import errors. An exception that still reaches
        ' this handler stops the remaining attachments and faults the activity.
        For Each drFile As Object In dtFiles.Rows
            Try
                ImportZalsaVex(drFile)
            Catch ex As Exception
                LogHandler.LogError(Me.GetType, String.Format("Fehler beim Importieren von {0}.", drFile("ID")), ex)
                Throw ex
            End Try
        Next
    End Sub

    Private Sub ImportZalsaVex(ByVal drImportFile As DataRow)
        Dim strMessage As String = String.Empty
        Dim bNodeValuesBeginning As Boolean = False
        Try
            ' Column indexes of the value and the timestamp within each record; the timestamp
            ' stays at column 0 for AT mailnames and becomes 3 otherwise.
            Dim iEnergiePosition As Integer = 0
            Dim iDatumPosition As Integer = 0

            ' The name prefix is the first 33 characters of the mailname without extension; a
            ' shorter name throws here, which ends as a warning and leaves the attachment
            ' unimported.
            Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(drImportFile("mailname")).Substring(0, 33)

            Dim csvConfig = New CsvHelper.Configuration.Configuration()
            csvConfig.CultureInfo = CultureInfo.InvariantCulture
            csvConfig.TrimOptions = TrimOptions.Trim
            csvConfig.Delimiter = ";"
            ' The log source is created before the content is read, so an attachment with fewer
            ' than two records still gets a new Statistik source but no node.
            Dim statisticSourceId As Integer = ADECommon.DataInterface.CreateLogSource("Statistik", LogValueTypes.Value, "", Guid.NewGuid())
            ' The attachment bytes come from the filecontent column and are read in memory;
            ' StreamReader takes the encoding from a byte-order mark and otherwise uses UTF-8.
            Using reader = New MemoryStream(CType(drImportFile("filecontent"), Byte()))
                Using sr = New StreamReader(reader)
                    Using csv = New CsvReader(sr, csvConfig)
                        ' Two reads skip the first record and leave the second one current, so it
                        ' is the first imported. An attachment with fewer than two records creates
                        ' no node, writes no rows and is not marked imported.
                        If csv.Read() AndAlso csv.Read() Then
                            Dim bulkTable As DataTable = ADECommon.DataInterface.BulkCreateTable()
                            ' Example: a mailname not starting with AT uses EOC_ plus field 2 of
                            ' the second record as node name, value column 5 and timestamp column
                            ' 3. An AT mailname with _D_ at characters 33 to 35 gets the
                            ' 33-character prefix plus _D and value column 1; any other AT
                            ' mailname gets _QH and value column 2, both with timestamp column 0.
                            If drImportFile("mailname").ToString.Substring(0, 2) <> "AT" Then
                                fileNameWithoutExtension = "EOC_" & csv.Context.Record(2)
                                iEnergiePosition = 5
                                iDatumPosition = 3
                            Else
                                If drImportFile("mailname").ToString.Substring(33, 3) = "_D_" Then
                                    fileNameWithoutExtension += "_D"
                                    iEnergiePosition = 1
                                Else
                                    fileNameWithoutExtension += "_QH"
                                    iEnergiePosition = 2
                                End If
                            End If
                            Dim statisticNode = New Node(statisticSourceId, fileNameWithoutExtension, fileNameWithoutExtension, "", NodeTypes.Value)
                            statisticNode.ValueType = LogValueTypes.Value
                            statisticNode.NodeId = ADECommon.DataInterface.CreateNode(statisticNode)

                            Dim bulkNodeInfo = ADECommon.DataInterface.BeginBulkInsert(New Node() {statisticNode})
                            ' From here on EndBulkInsert must be called; the flag keeps the
                            ' Finally block from ending a bulk insert that never began.
                            bNodeValuesBeginning = True
                            ' Do...Loop While handles the current record before reading the next,
                            ' so the second record is not skipped; Sequence counts 1, 2, 3 per row
                            ' in file order.
                            Do
                                bulkNodeInfo(statisticNode).Sequence += 1
                                ADECommon.DataInterface.BulkCreateRow(bulkTable, statisticNode.SourceId, statisticNode.NodeId, bulkNodeInfo(statisticNode).Sequence, csv.Context.Record(iEnergiePosition), csv.Context.Record(iDatumPosition))
                            Loop While csv.Read
                            ADECommon.DataInterface.BulkInsert(bulkTable.TableName, bulkTable)
                            ' Marking happens only after BulkInsert returns, so any earlier
                            ' exception leaves imported = 0 and the attachment is selected again
                            ' by SelectInboxAttachmentsGraph.
                            SetGraphFileAsImported(drImportFile("ID"))
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            strMessage = ex.ToString
        Finally
            ' EndBulkInsert failures get their own error log so they neither replace the import
            ' message nor escape to ImportFiles.
            Try
                If bNodeValuesBeginning Then
                    ADECommon.DataInterface.EndBulkInsert()
                End If
            Catch ex As Exception
                LogHandler.LogError(Me.GetType, "Fehler beim Beenden des BulkInserts", ex)
            End Try

            ' Import errors end as a warning here and are not rethrown, so the loop in ImportFiles
            ' moves on to the next attachment.
            If strMessage IsNot String.Empty Then
                LogHandler.LogWarn(Me.GetType(), "Beim Import der Datei """ & drImportFile("mailname") & """ sind Fehler aufgetreten!" & ControlChars.CrLf & ControlChars.CrLf & strMessage)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The rows must supply the ID, mailname and filecontent columns used by ImportZalsaVex.
    ''' </summary>
    Private Function SelectInboxAttachmentsGraph() As DataTable
        Dim query As String = "select * from T_PM_EMAIL_ATTACHEMENT_GRAPH" & ControlChars.CrLf
        ' Rows set to imported = 1 by SetGraphFileAsImported are excluded, so successfully
        ' imported attachments are not selected again.
        query &= "where imported = 0" & ControlChars.CrLf
        Return m_ds.RunQuery(query)
    End Function

    Private Sub SetGraphFileAsImported(mailId As Integer)
        ' Updates only the imported column of the row with the matching ID, through the FM data
        ' source.
        Dim im As New InsertUpateManager(m_ds, "T_PM_EMAIL_ATTACHEMENT_GRAPH")
        im.AddDataParameter("imported", 1)
        im.AddWhereParameter("ID", mailId)
        im.PerformUpdate()
    End Sub

End Class

''' <summary>
''' XML-serializable message header with routing data, sector, and DocumentMode and Duplicate
''' written as attributes; the XmlInclude lets the serializer accept
''' ConsumptionRecordMarketParticipantDirectory where this type is declared.
''' </summary>
<System.Xml.Serialization.XmlIncludeAttribute(GetType(ConsumptionRecordMarketParticipantDirectory)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class MarketParticipantDirectory

    Private routingHeaderField As RoutingHeader

    Private sectorField As Sector

    Private documentModeField As DocumentMode

    Private duplicateField As Boolean

    Public Property RoutingHeader() As RoutingHeader
        Get
            Return Me.routingHeaderField
        End Get
        Set
            Me.routingHeaderField = value
        End Set
    End Property

    Public Property Sector() As Sector
        Get
            Return Me.sectorField
        End Get
        Set
            Me.sectorField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property DocumentMode() As DocumentMode
        Get
            Return Me.documentModeField
        End Get
        Set
            Me.documentModeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property Duplicate() As Boolean
        Get
            Return Me.duplicateField
        End Get
        Set
            Me.duplicateField = value
        End Set
    End Property
End Class

''' <summary>
''' Sender and receiver addresses plus the creation timestamp of the message, each mapped to a child
''' element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class RoutingHeader

    Private senderField As RoutingAddress

    Private receiverField As RoutingAddress

    Private documentCreationDateTimeField As Date

    Public Property Sender() As RoutingAddress
        Get
            Return Me.senderField
        End Get
        Set
            Me.senderField = value
        End Set
    End Property

    Public Property Receiver() As RoutingAddress
        Get
            Return Me.receiverField
        End Get
        Set
            Me.receiverField = value
        End Set
    End Property

    Public Property DocumentCreationDateTime() As Date
        Get
            Return Me.documentCreationDateTimeField
        End Get
        Set
            Me.documentCreationDateTimeField = value
        End Set
    End Property
End Class

''' <summary>
''' One routing address: MessageAddress is element text and AddressType is written as an attribute.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class RoutingAddress

    Private messageAddressField As String

    Private addressTypeField As AddressType

    Public Property MessageAddress() As String
        Get
            Return Me.messageAddressField
        End Get
        Set
            Me.messageAddressField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property AddressType() As AddressType
        Get
            Return Me.addressTypeField
        End Get
        Set
            Me.addressTypeField = value
        End Set
    End Property
End Class

''' <summary>
''' One metered interval; Energiedatenimport reads only DateTimeFrom as the row timestamp and
''' BillingQuantity as the value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class ConsumptionPosition

    Private dateTimeFromField As Date

    Private dateTimeToField As Date

    Private meteringMethodField As MeteringMethod

    Private meteringMethodFieldSpecified As Boolean

    Private billingUOMField As UOMType

    Private billingQuantityField As Decimal

    Public Property DateTimeFrom() As Date
        Get
            Return Me.dateTimeFromField
        End Get
        Set
            Me.dateTimeFromField = value
        End Set
    End Property

    Public Property DateTimeTo() As Date
        Get
            Return Me.dateTimeToField
        End Get
        Set
            Me.dateTimeToField = value
        End Set
    End Property

    Public Property MeteringMethod() As MeteringMethod
        Get
            Return Me.meteringMethodField
        End Get
        Set
            Me.meteringMethodField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes MeteringMethod only when this flag is true and sets the flag when the
    ''' element is read, so code building a position must set it to include the method.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property MeteringMethodSpecified() As Boolean
        Get
            Return Me.meteringMethodFieldSpecified
        End Get
        Set
            Me.meteringMethodFieldSpecified = value
        End Set
    End Property

    Public Property BillingUOM() As UOMType
        Get
            Return Me.billingUOMField
        End Get
        Set
            Me.billingUOMField = value
        End Set
    End Property

    Public Property BillingQuantity() As Decimal
        Get
            Return Me.billingQuantityField
        End Get
        Set
            Me.billingQuantityField = value
        End Set
    End Property
End Class

''' <summary>
''' Because of XmlElementAttribute on the array, each ConsumptionPosition appears directly under
''' ConsumptionData without a wrapper element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class ConsumptionData

    Private consumptionPositionField() As ConsumptionPosition

    Private meterCodeField As String

    <System.Xml.Serialization.XmlElementAttribute("ConsumptionPosition")>  _
    Public Property ConsumptionPosition() As ConsumptionPosition()
        Get
            Return Me.consumptionPositionField
        End Get
        Set
            Me.consumptionPositionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property MeterCode() As String
        Get
            Return Me.meterCodeField
        End Get
        Set
            Me.meterCodeField = value
        End Set
    End Property
End Class

''' <summary>
''' Consumption section holding the reference number, reason, period bounds, interval and the
''' ConsumptionData blocks.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class Consumption

    Private referenceNumberField As String

    Private meteringReasonField As MeteringReason

    Private meteringPeriodStartField As Date

    Private meteringPeriodEndField As Date

    Private meteringIntervallField As MeteringIntervall

    Private numberOfMeteringIntervallField As String

    Private consumptionDataField() As ConsumptionData

    Public Property ReferenceNumber() As String
        Get
            Return Me.referenceNumberField
        End Get
        Set
            Me.referenceNumberField = value
        End Set
    End Property

    Public Property MeteringReason() As MeteringReason
        Get
            Return Me.meteringReasonField
        End Get
        Set
            Me.meteringReasonField = value
        End Set
    End Property

    Public Property MeteringPeriodStart() As Date
        Get
            Return Me.meteringPeriodStartField
        End Get
        Set
            Me.meteringPeriodStartField = value
        End Set
    End Property

    Public Property MeteringPeriodEnd() As Date
        Get
            Return Me.meteringPeriodEndField
        End Get
        Set
            Me.meteringPeriodEndField = value
        End Set
    End Property

    Public Property MeteringIntervall() As MeteringIntervall
        Get
            Return Me.meteringIntervallField
        End Get
        Set
            Me.meteringIntervallField = value
        End Set
    End Property

    ''' <summary>
    ''' The schema type is xs:integer, which has no fixed range, so the value is held as text rather
    ''' than as a numeric type.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property NumberOfMeteringIntervall() As String
        Get
            Return Me.numberOfMeteringIntervallField
        End Get
        Set
            Me.numberOfMeteringIntervallField = value
        End Set
    End Property

    ''' <summary>
    ''' Repeated ConsumptionData elements map to this array in document order; Energiedatenimport
    ''' imports only the first.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ConsumptionData")>  _
    Public Property ConsumptionData() As ConsumptionData()
        Get
            Return Me.consumptionDataField
        End Get
        Set
            Me.consumptionDataField = value
        End Set
    End Property
End Class

''' <summary>
''' Contact details of the administrative contact, each a plain child element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class AdministrativeContact

    Private name1Field As String

    Private competenceField As String

    Private phoneField As String

    Private faxField As String

    Private emailField As String

    Public Property Name1() As String
        Get
            Return Me.name1Field
        End Get
        Set
            Me.name1Field = value
        End Set
    End Property

    Public Property Competence() As String
        Get
            Return Me.competenceField
        End Get
        Set
            Me.competenceField = value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return Me.phoneField
        End Get
        Set
            Me.phoneField = value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return Me.faxField
        End Get
        Set
            Me.faxField = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Me.emailField
        End Get
        Set
            Me.emailField = value
        End Set
    End Property
End Class

''' <summary>
''' Base process header with message and conversation ids, process date and metering point; the
''' XmlInclude lets ConsumptionRecordProcessDirectory be serialized wherever this type is declared.
''' </summary>
<System.Xml.Serialization.XmlIncludeAttribute(GetType(ConsumptionRecordProcessDirectory)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class ProcessDirectory

    Private messageIdField As String

    Private conversationIdField As String

    Private processDateField As Date

    Private meteringPointField As String

    Public Property MessageId() As String
        Get
            Return Me.messageIdField
        End Get
        Set
            Me.messageIdField = value
        End Set
    End Property

    Public Property ConversationId() As String
        Get
            Return Me.conversationIdField
        End Get
        Set
            Me.conversationIdField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType date maps to xs:date, so only the date part is written and any time of day is
    ''' dropped on output.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")>  _
    Public Property ProcessDate() As Date
        Get
            Return Me.processDateField
        End Get
        Set
            Me.processDateField = value
        End Set
    End Property

    ''' <summary>
    ''' Energiedatenimport uses this value as the node name for an XML import.
    ''' </summary>
    Public Property MeteringPoint() As String
        Get
            Return Me.meteringPointField
        End Get
        Set
            Me.meteringPointField = value
        End Set
    End Property
End Class

''' <summary>
''' Adds the contact and the Consumption section that Energiedatenimport walks to reach the
''' positions.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21")>  _
Public Class ConsumptionRecordProcessDirectory
    Inherits ProcessDirectory

    Private administrativeContactField As AdministrativeContact

    Private consumptionField As Consumption

    Public Property AdministrativeContact() As AdministrativeContact
        Get
            Return Me.administrativeContactField
        End Get
        Set
            Me.administrativeContactField = value
        End Set
    End Property

    Public Property Consumption() As Consumption
        Get
            Return Me.consumptionField
        End Get
        Set
            Me.consumptionField = value
        End Set
    End Property
End Class
