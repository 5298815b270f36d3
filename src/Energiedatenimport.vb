' Workflow activity that loads energy readings from files into the ADE data source, creating one
' new value node per imported file. Execute resolves the ADE data source into m_dsAde and calls
' StartImport, which initializes ADECommon with it and then imports either the single CSV file
' named by CSVFile or every XML file in ImportFolder. Both import paths create a Statistik log
' source and node, number each reading with the node's bulk sequence, collect rows in a bulk table
' and insert them with one BulkInsert call, followed by EndBulkInsert. CSV errors are logged as
' warnings; XML errors are logged per file and the folder loop continues.
Imports System.Globalization
Imports TORTERIO.XMLStructure
Imports DOX.Framework.Core.ModuleLayers.GNR
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Serialization
Imports DOX.Framework.Core.Framework
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration
Imports ADECommon

<Serializable()> Public Class Energiedatenimport
    Inherits Activity

    ''' <summary>
    ''' Both properties are workflow dependency properties defaulting to empty, which StartImport
    ''' treats as not set.
    ''' </summary>
    Public Shared Shadows CSVFileProperty As DependencyProperty = DependencyProperty.Register("CSVFile", GetType(String), GetType(Energiedatenimport), New PropertyMetadata(String.Empty))
    Public Shared Shadows ImportFolderProperty As DependencyProperty = DependencyProperty.Register("ImportFolder", GetType(String), GetType(Energiedatenimport), New PropertyMetadata(String.Empty))

#Region "Properties"
    Public Property CSVFile() As String
        Get
            Return CType(Me.GetValue(CSVFileProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(CSVFileProperty, value)
        End Set
    End Property
    Public Property ImportFolder() As String
        Get
            Return CType(Me.GetValue(ImportFolderProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ImportFolderProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Set by Execute; StartImport passes it to ADECommon.DataInterface.InitDataSource, so a direct
    ''' StartImport call needs it assigned first.
    ''' </summary>
    Public m_dsAde As TORTERIO.XMLStructure.TORTERIODataSource
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus
        Dim ConfigService As DefaultConfigurationService = CType(executionContext.GetService(GetType(DefaultConfigurationService)), DefaultConfigurationService)
        m_dsAde = ConfigService.GetOrCreateDatasource("ADE")
        StartImport()
        Return ActivityExecutionStatus.Closed
    End Function

    Public Sub StartImport()
        ADECommon.DataInterface.InitDataSource(m_dsAde)
        ' CSVFile takes precedence: when it is set, ImportFolder is ignored, and when neither is
        ' set nothing is imported.
        If Not String.IsNullOrEmpty(CSVFile) Then
            Try
                ImportZalsaVex(CSVFile)
            Catch ex As Exception
                LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Importieren von {0}.", CSVFile), ex)
            End Try
        ElseIf Not String.IsNullOrEmpty(ImportFolder) Then
            ImportFiles(ImportFolder)
        End If
    End Sub

    Private Sub ImportFiles(ByVal folder As String)
        ' Only .xml files directly in the folder are read; each stream is closed after its file,
        ' and a failure in one file is logged before the next is tried. A missing folder throws
        ' from GetFiles, outside the per-file handler.
        For Each f As String In Directory.GetFiles(folder, "*.xml")
            Try
                Using stream As FileStream = File.OpenRead(f)
                    ImportZalsaVexXML(stream)
                End Using
            Catch ex As Exception
                LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Importieren von {0}.", f), ex)
            End Try
        Next
    End Sub

    Private Sub ImportZalsaVex(ByVal csvPath As String)
        ' A path that does not exist is skipped without any log entry.
        If IO.File.Exists(csvPath) Then
            Dim additionalInfo As String = String.Empty
            Try
                Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(csvPath)

                Dim csvConfig = New CsvHelper.Configuration.Configuration()
                csvConfig.CultureInfo = CultureInfo.InvariantCulture
                csvConfig.TrimOptions = TrimOptions.Trim
                csvConfig.Delimiter = ";"

                Using reader = New StreamReader(csvPath)
                    Using csv = New CsvReader(reader, csvConfig)

                        ' The first record is consumed here and never imported; every following
                        ' record becomes one row, with field 2 as the value and field 0 as the
                        ' timestamp. A file with one record creates the node but no rows, and an
                        ' empty file creates nothing.
                        If csv.Read() Then
                            Dim bulkTable As DataTable = ADECommon.DataInterface.BulkCreateTable()
                            Dim statisticSourceId As Integer = ADECommon.DataInterface.CreateLogSource("Statistik", LogValueTypes.Value, "", Guid.NewGuid())
                            Dim statisticNode = New Node(statisticSourceId, fileNameWithoutExtension, fileNameWithoutExtension, "", NodeTypes.Value)
                            statisticNode.ValueType = LogValueTypes.Value
                            statisticNode.NodeId = ADECommon.DataInterface.CreateNode(statisticNode)
                            Dim bulkNodeInfo = ADECommon.DataInterface.BeginBulkInsert(New Node() {statisticNode})
                            While csv.Read
                                ' The sequence lives in the bulk info returned for this node, so
                                ' rows are numbered 1, 2, 3 in file order.
                                bulkNodeInfo(statisticNode).Sequence += 1
                                ADECommon.DataInterface.BulkCreateRow(bulkTable, statisticNode.SourceId, statisticNode.NodeId, bulkNodeInfo(statisticNode).Sequence, csv.Context.Record(2), csv.Context.Record(0))
                            End While
                            ADECommon.DataInterface.BulkInsert(bulkTable.TableName, bulkTable)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                additionalInfo = ex.ToString
            Finally
                ' EndBulkInsert runs on every path here, including an empty file or an exception
                ' before BeginBulkInsert.
                ADECommon.DataInterface.EndBulkInsert()
                If additionalInfo IsNot String.Empty Then
                    LogHandler.LogWarn(Me.GetType(), "Beim Import der Datei """ & Path.GetFileName(csvPath) & """ sind Fehler aufgetreten!" & ControlChars.CrLf & ControlChars.CrLf & additionalInfo)
                End If
            End Try
        End If
    End Sub

    Private Sub ImportZalsaVexXML(ByVal xmlStream As Stream)
        Dim additionalInfo As String = String.Empty
        Try
            Dim oXMLSerializer As New Xml.Serialization.XmlSerializer(GetType(ConsumptionRecord))
            Dim crxml As ConsumptionRecord = CType(oXMLSerializer.Deserialize(xmlStream), ConsumptionRecord)

            ' The metering point is passed as both name arguments of the new node.
            Dim sTemp As String = crxml.ProcessDirectory.MeteringPoint

            Dim bulkTable As DataTable = ADECommon.DataInterface.BulkCreateTable()
            Dim statisticSourceId As Integer = ADECommon.DataInterface.CreateLogSource("Statistik", LogValueTypes.Value, "", Guid.NewGuid())
            Dim statisticNode = New Node(statisticSourceId, sTemp, sTemp, "", NodeTypes.Value)
            statisticNode.ValueType = LogValueTypes.Value
            statisticNode.NodeId = ADECommon.DataInterface.CreateNode(statisticNode)
            Dim bulkNodeInfo = ADECommon.DataInterface.BeginBulkInsert(New Node() {statisticNode})

            ' Only the first ConsumptionData entry is imported; each position gives one row with
            ' BillingQuantity converted to Single and DateTimeFrom as its timestamp. A record with
            ' no ConsumptionData throws from First and takes the error path below.
            For Each ip As ConsumptionPosition In crxml.ProcessDirectory.Consumption.ConsumptionData.First.ConsumptionPosition
                bulkNodeInfo(statisticNode).Sequence += 1
                ADECommon.DataInterface.BulkCreateRow(bulkTable, statisticNode.SourceId, statisticNode.NodeId, bulkNodeInfo(statisticNode).Sequence, Convert.ToSingle(ip.BillingQuantity), ip.DateTimeFrom)
            Next
            ADECommon.DataInterface.BulkInsert(bulkTable.TableName, bulkTable)

        Catch ex As Exception
            additionalInfo = ex.ToString
        Finally
            ADECommon.DataInterface.EndBulkInsert()
            If additionalInfo IsNot String.Empty Then
                ' Any failure is rethrown, after EndBulkInsert, as a new exception carrying the
                ' full original text, so ImportFiles logs it as an error for that file.
                Throw New Exception(additionalInfo)
            End If
        End Try
    End Sub

End Class
